Imports Xunit

' The program reads LIAB.mdb, LIAB.sql and its theme files from its working folder, so the tests
' that run it share the build output folder and run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Program_Folder

    ' Works in the build output folder, with no LIAB.mdb yet.
    Public Sub Use_New_Database()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        IO.File.Delete("LIAB.mdb")
    End Sub

    ' The number of rows that a SELECT on LIAB.mdb gives.
    Public Function Count(ByVal sql As String) As Integer
        Dim myDb As New DBClass.OLEDatabase
        myDb.Filename = "LIAB.mdb"
        myDb.SQL = sql
        myDb.ExecSQL()
        Return myDb.RecordCount
    End Function

End Module
