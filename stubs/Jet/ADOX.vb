' Stand-in for ADOX (ADO Extensions for DDL): Create makes a new, empty SQLite database file at the
' connection string's Data Source, replacing a file already there, and leaves it open.
Namespace ADOX
    Public Class Catalog
        Public ActiveConnection As ADODB.Connection

        Public Sub Create(ByVal connectionString As String)
            IO.File.Delete(DataSource(connectionString))
            ActiveConnection = New ADODB.Connection()
            ActiveConnection.Database = Connect(connectionString)
            ActiveConnection.Database.Open()
        End Sub
    End Class

    Public Class CatalogClass
        Inherits Catalog
    End Class
End Namespace
