' Example of DBClass.OLEDatabase: DBClassExample FILE NAME...
' Creates the database FILE with a table of the NAMEs, renames the first, deletes the last and
' adds one through Save, then compacts FILE into FILE.compact, printing the table each time.
Module Program

    Sub Main(ByVal args() As String)
        Dim myDb As New DBClass.OLEDatabase
        myDb.Filename = args(0)
        myDb.CreateDatabase(DBClass.OLEDatabase.DBVersion.Access2000)
        Run(myDb, "CREATE TABLE Players (PlayerID INTEGER PRIMARY KEY AUTOINCREMENT, PlayerNick TEXT)")
        For Each Name As String In args.Skip(1)
            Run(myDb, "INSERT INTO Players ( PlayerNick ) VALUES (""" & Name.Replace("""", """""") & """)")
        Next
        Print_Players(myDb)

        myDb.Value(0, "PlayerNick") = myDb.Value(0, "PlayerNick") & " (renamed)"
        myDb.Data.dDataSet.Tables(0).Rows(myDb.RecordCount - 1).Delete()
        myDb.Data.dDataSet.Tables(0).Rows.Add(Nothing, "added by Save")
        myDb.Save()
        Print_Players(myDb)

        myDb.CompactDatabase(args(0) & ".compact", DBClass.OLEDatabase.DBVersion.Access2000)
        myDb.Filename = args(0) & ".compact"
        Console.WriteLine("Compacted into " & myDb.Filename & ":")
        Print_Players(myDb)
    End Sub

    Private Sub Run(ByVal myDb As DBClass.OLEDatabase, ByVal sql As String)
        myDb.SQL = sql
        myDb.ExecSQL()
    End Sub

    Private Sub Print_Players(ByVal myDb As DBClass.OLEDatabase)
        Run(myDb, "SELECT * FROM Players;")
        Console.WriteLine(myDb.RecordCount & " rows, columns " & myDb.ColumnName(0) & " and " & myDb.ColumnName(myDb.ColumnCount - 1))
        For Row As Integer = 0 To myDb.RecordCount - 1
            Console.WriteLine("  " & myDb.Value(Row, "PlayerID") & " " & myDb.Value(Row, "PlayerNick"))
        Next
    End Sub

End Module
