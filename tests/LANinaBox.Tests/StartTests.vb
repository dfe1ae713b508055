Imports Xunit
Imports LAN_in_a_Box

Public Class StartTests

    <Fact>
    Public Sub DeleteRemovesTheCompetitionWithAllItsData()
        Use_New_Database()
        Start.Main({"add", "1", "Quake", "8201", "2"})
        Start.Main({"add", "2", "Doom", "8202", "2"})
        Assert.Equal(2, Count("SELECT * FROM Servers WHERE ServerName IN ('Quake', 'Doom')"))

        Dim Data_Base As New Dbase
        Dim Team_IDs As New List(Of Integer)
        For Server As Integer = 1 To 2
            Dim Player_ID As Integer = Data_Base.Add_Player(Server, "player" & Server, "", "pw", "", "", "")
            Data_Base.Add_Team(Server, "team" & Server, "tpw", "", Player_ID.ToString(), "", "T" & Server)
            Dim Team_ID As Integer = Data_Base.Get_Team_ID_by_Name_and_Password(Server, "team" & Server, "tpw")
            Team_IDs.Add(Team_ID)
            Data_Base.Join_Team(Server, Team_ID, Player_ID)
            Data_Base.Challenge(Server, Team_ID, Team_ID, "game server", "now", "", "", "")
            Data_Base.Send_Message(Server, "hello", Team_ID, Team_ID, Player_ID, 202, "", 202, "")
            Data_Base.Add_News(Server, "heading", "body")
            Run("INSERT INTO Links ( LinkServerID, LinkName, LinkURL ) VALUES (" & Server & ", 'map', 'http://files/map.zip')")
        Next

        Start.Main({"delete", "1"})

        For Server As Integer = 1 To 2
            Dim Kept As Integer = If(Server = 2, 1, 0)
            Assert.Equal(Kept, Count("SELECT * FROM Servers WHERE ServerID=" & Server))
            Assert.Equal(Kept, Count("SELECT * FROM Teams WHERE TeamName='team" & Server & "'"))
            Assert.Equal(Kept, Count("SELECT * FROM Members WHERE MemberServerID=" & Server))
            Assert.Equal(Kept, Count("SELECT * FROM Rankings WHERE RankingServerID=" & Server))
            Assert.Equal(Kept, Count("SELECT * FROM Rounds WHERE RoundServerID=" & Server))
            Assert.Equal(Kept, Count("SELECT * FROM Messages WHERE MessageTeamSend=" & Team_IDs(Server - 1)))
            Assert.Equal(Kept, Count("SELECT * FROM News WHERE NewsServerID=" & Server))
            Assert.Equal(Kept, Count("SELECT * FROM Links WHERE LinkServerID=" & Server))
        Next
    End Sub

    <Fact>
    Public Sub ServedCompetitionAnswersOverLoopback()
        Use_New_Database()
        Dim Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        Dim Port As Integer = CType(Free.LocalEndpoint, Net.IPEndPoint).Port
        Free.Stop()
        Start.Main({"add", "1", "Quake", Port.ToString(), "2"})
        Start.Serve()

        Dim Reply As String = ""
        For Attempt As Integer = 1 To 50
            Try
                Using Client As New Net.Sockets.TcpClient("127.0.0.1", Port)
                    Dim Request() As Byte = Text.Encoding.ASCII.GetBytes("GET /home HTTP/1.0" & vbCrLf & vbCrLf)
                    Client.GetStream().Write(Request, 0, Request.Length)
                    Reply = New IO.StreamReader(Client.GetStream()).ReadToEnd()
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Assert.StartsWith("HTTP/1.0 200 Document follows", Reply)
        Assert.Contains("Top 5 ladder", Reply)
    End Sub
End Class
