' Stand-in for JRO (Jet and Replication Objects): CompactDatabase writes a compacted copy of the
' source SQLite database to the destination's Data Source (SQLite's VACUUM INTO).
Imports Mono.Data.Sqlite

Namespace JRO
    Public Class JetEngine
        Public Sub CompactDatabase(ByVal sourceConnection As String, ByVal destinationConnection As String)
            Using source As SqliteConnection = Connect(sourceConnection)
                source.Open()
                Dim vacuum As New SqliteCommand("VACUUM INTO @file", source)
                vacuum.Parameters.AddWithValue("@file", DataSource(destinationConnection))
                vacuum.ExecuteNonQuery()
            End Using
        End Sub
    End Class

    Public Class JetEngineClass
        Inherits JetEngine
    End Class
End Namespace
