Imports Xunit

Public Class OLEDatabaseTests

    ' A new database file with table Players (PlayerID key, Nick) holding bob and ann.
    Private Function NewDatabase() As DBClass.OLEDatabase
        Dim myDb As New DBClass.OLEDatabase
        ' A Guid file name gives each test a database of its own.
        myDb.Filename = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".mdb")
        myDb.CreateDatabase(DBClass.OLEDatabase.DBVersion.Access2000)
        ' AUTOINCREMENT gives bob PlayerID 1 and ann 2, which the later expected strings rely on.
        Run(myDb, "CREATE TABLE Players (PlayerID INTEGER PRIMARY KEY AUTOINCREMENT, Nick TEXT)")
        ' The doubled quotes put "bob" in the SQL; SQLite reads a double-quoted word that names no
        ' column as a string literal.
        Run(myDb, "INSERT INTO Players ( Nick ) VALUES (""bob"")")
        Run(myDb, "INSERT INTO Players ( Nick ) VALUES (""ann"")")
        Return myDb
    End Function

    Private Sub Run(ByVal myDb As DBClass.OLEDatabase, ByVal sql As String)
        myDb.SQL = sql
        myDb.ExecSQL()
    End Sub

    Private Function Nicks(ByVal myDb As DBClass.OLEDatabase) As String
        ' ORDER BY keeps the output stable, e.g. "1:bob,2:ann" for a new database.
        Run(myDb, "SELECT PlayerID, Nick FROM Players ORDER BY PlayerID;")
        Dim found As New List(Of String)
        For row As Integer = 0 To myDb.RecordCount - 1
            found.Add(myDb.Value(row, "PlayerID") & ":" & myDb.Value(row, "Nick"))
        Next
        Return String.Join(",", found)
    End Function

    <Fact>
    Public Sub CreateRunStatementsAndSelect()
        Dim myDb As DBClass.OLEDatabase = NewDatabase()
        ' ann has PlayerID 2 and sorts second, so she is row 1 in the zero-based Value check
        ' below.
        Run(myDb, "UPDATE Players SET Nick=""anna"" WHERE PlayerID=2;")
        Run(myDb, "SELECT PlayerID, Nick FROM Players ORDER BY PlayerID;")
        Assert.Equal(2, myDb.RecordCount)
        Assert.Equal(2, myDb.ColumnCount)
        Assert.Equal("Nick", myDb.ColumnName(1))
        Assert.Equal("anna", myDb.Value(1, "Nick"))
    End Sub

    <Fact>
    Public Sub SaveWritesAddedChangedAndDeletedRows()
        Dim myDb As DBClass.OLEDatabase = NewDatabase()
        ' The SELECT loads the Players rows into the data set that the edits and Save work on.
        Run(myDb, "SELECT PlayerID, Nick FROM Players ORDER BY PlayerID;")
        myDb.Value(0, "Nick") = "bobby"
        ' Row 1 is ann; Delete only marks the row, and Save is expected to remove it from the
        ' file.
        myDb.Data.dDataSet.Tables(0).Rows(1).Delete()
        Dim added As DataRow = myDb.Data.dDataSet.Tables(0).NewRow()
        added("Nick") = "cat"
        myDb.Data.dDataSet.Tables(0).Rows.Add(added)
        myDb.Save()
        ' cat gets ID 3, not 2: AUTOINCREMENT never reuses the ID of a deleted row.
        Assert.Equal("1:bobby,3:cat", Nicks(myDb))
        ' A second Save sends nothing that the first one wrote.
        added = myDb.Data.dDataSet.Tables(0).NewRow()
        added("Nick") = "dan"
        myDb.Data.dDataSet.Tables(0).Rows.Add(added)
        myDb.Save()
        ' dan takes ID 4; if the first Save sent dan again, a second dan row with ID 5 would
        ' appear.
        myDb.Save()
        Assert.Equal("1:bobby,3:cat,4:dan", Nicks(myDb))
    End Sub

    <Fact>
    Public Sub CompactWritesACopy()
        Dim myDb As DBClass.OLEDatabase = NewDatabase()
        Dim copy As New DBClass.OLEDatabase
        ' copy is only given a file name, so its rows can come only from the compacted file.
        copy.Filename = myDb.Filename & ".compact"
        myDb.CompactDatabase(copy.Filename, DBClass.OLEDatabase.DBVersion.Access2000)
        Assert.Equal("1:bob,2:ann", Nicks(copy))
    End Sub

    <Fact>
    Public Sub AccessDeleteForms()
        Dim myDb As DBClass.OLEDatabase = NewDatabase()
        Run(myDb, "INSERT INTO Players ( Nick ) VALUES (""cat"")")
        Run(myDb, "CREATE TABLE Members (MemberPlayerID INTEGER, MemberServerID INTEGER)")
        Run(myDb, "INSERT INTO Members ( MemberPlayerID, MemberServerID ) VALUES (3, 7)")
        ' ToSqlite turns this into DELETE FROM Players WHERE rowid IN (SELECT Players.rowid FROM
        ' Players INNER JOIN Members ... WHERE (MemberServerID=7)), which removes cat (ID 3).
        Run(myDb, "DELETE Players.* FROM Players INNER JOIN Members ON (Players.PlayerID = Members.MemberPlayerID) WHERE (MemberServerID=7);")
        Assert.Equal("1:bob,2:ann", Nicks(myDb))
        ' With a column-list target, ToSqlite takes the table name from the part before the first
        ' dot, here Players.
        Run(myDb, "DELETE Players.PlayerID, Players.Nick FROM Players WHERE ((PlayerID=2));")
        Assert.Equal("1:bob", Nicks(myDb))
        ' With a * target, ToSqlite uses the FROM text as the table name, so bob goes and the
        ' table is left empty.
        Run(myDb, "DELETE * FROM Players WHERE (Nick=""bob"");")
        Assert.Equal("", Nicks(myDb))
    End Sub

    <Fact>
    Public Sub EachSelectFillsANewResult()
        Dim myDb As DBClass.OLEDatabase = NewDatabase()
        Run(myDb, "CREATE TABLE News (Heading TEXT, Body TEXT, Posted TEXT)")
        Run(myDb, "INSERT INTO News ( Heading, Body, Posted ) VALUES (""h"", ""b"", ""p"")")
        Run(myDb, "SELECT Heading, Body, Posted FROM News;")
        ' Keeping the first result's data set lets the test check below that the next SELECT
        ' leaves it intact.
        Dim news As DataSet = myDb.Data.dDataSet
        Run(myDb, "SELECT Nick FROM Players;")
        ' The counts come from the second SELECT only: one column (Nick) and two rows.
        Assert.Equal(1, myDb.ColumnCount)
        Assert.Equal(2, myDb.RecordCount)
        Assert.Equal("h", news.Tables(0).Rows(0)("Heading"))
    End Sub
End Class
