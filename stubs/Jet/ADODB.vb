' Stand-in for ADODB (ActiveX Data Objects): a Connection is an SQLite connection.
Imports Mono.Data.Sqlite

Namespace ADODB
    Public Class Connection
        Friend Database As SqliteConnection

        Public Sub Close()
            If Database IsNot Nothing Then Database.Close()
        End Sub
    End Class

    Public Class ConnectionClass
        Inherits Connection
    End Class
End Namespace
