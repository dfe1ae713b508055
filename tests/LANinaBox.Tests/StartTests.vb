Imports Xunit
Imports LAN_in_a_Box

Public Class StartTests

    <Fact>
    Public Sub DeleteRemovesTheCompetitionWithAllItsData()
        Use_New_Database()
        ' Two competitions are made, so deleting one can be checked against the other.
        Start.Main({"add", "1", "Quake", "8201", "2"})
        Start.Main({"add", "2", "Doom", "8202", "2"})
        Assert.Equal(2, Count("SELECT * FROM Servers WHERE ServerName IN ('Quake', 'Doom')"))

        Dim Data_Base As New Dbase
        Dim Team_IDs As New List(Of Integer)
        ' Each competition gets one row of each kind that the checks below count: a player, a
        ' team, a membership, a round from the team challenging itself, a message, a news item and
        ' a link.
        For Server As Integer = 1 To 2
            Dim Player_ID As Integer = Data_Base.Add_Player(Server, "player" & Server, "", "pw", "", "", "")
            Data_Base.Add_Team(Server, "team" & Server, "tpw", "", Player_ID.ToString(), "", "T" & Server)
            Dim Team_ID As Integer = Data_Base.Get_Team_ID_by_Name_and_Password(Server, "team" & Server, "tpw")
            Team_IDs.Add(Team_ID)
            Data_Base.Join_Team(Server, Team_ID, Player_ID)
            Data_Base.Challenge(Server, Team_ID, Team_ID, "game server", "now", "", "", "")
            Data_Base.Send_Message(Server, "hello", Team_ID, Team_ID, Player_ID, 202, "", 202, "")
            Data_Base.Add_News(Server, "heading", "body")
            Data_Base.Add_Link(Server, "map", "", "http://files/map.zip")
        Next

        ' Deleting competition 1 also makes its admin login fail.
        Start.Main({"delete", "1"})
        Assert.False(Data_Base.Check_Login(1, "admin", ""))

        For Server As Integer = 1 To 2
            ' Competition 1 should have no rows left in any of these tables, and competition 2
            ' should have one in each.
            Dim Kept As Integer = If(Server = 2, 1, 0)
            Assert.Equal(Kept, Count("SELECT * FROM Servers WHERE ServerID=" & Server))
            Assert.Equal(Kept, Count("SELECT * FROM Teams WHERE TeamName='team" & Server & "'"))
            Assert.Equal(Kept, Count("SELECT * FROM Members WHERE MemberServerID=" & Server))
            Assert.Equal(Kept, Count("SELECT * FROM Rankings WHERE RankingServerID=" & Server))
            Assert.Equal(Kept, Count("SELECT * FROM Rounds WHERE RoundServerID=" & Server))
            ' Messages are counted by sending team. Team_IDs is indexed from 0, hence Server - 1.
            Assert.Equal(Kept, Count("SELECT * FROM Messages WHERE MessageTeamSend=" & Team_IDs(Server - 1)))
            Assert.Equal(Kept, Count("SELECT * FROM News WHERE NewsServerID=" & Server))
            Assert.Equal(Kept, Count("SELECT * FROM Links WHERE LinkServerID=" & Server))
        Next
    End Sub

    ' Two competitions served on free loopback ports: the welcome page lists both, and a posted
    ' form's last field arrives without the rest of the receive buffer.
    <Fact>
    Public Sub ServedCompetitionsAnswerOverLoopback()
        Use_New_Database()
        Dim Ports As New List(Of Integer)
        For Server As Integer = 1 To 2
            ' Port 0 lets the system pick a free port. The listener is stopped at once so that
            ' Main can register that port.
            Dim Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            Free.Start()
            Ports.Add(CType(Free.LocalEndpoint, Net.IPEndPoint).Port)
            Free.Stop()
            Start.Main({"add", Server.ToString(), "Ladder" & Server, Ports(Server - 1).ToString(), "2"})
        Next
        ' Serve starts both competitions. Ask retries while their listeners come up.
        Start.Serve()

        ' The second competition's root page links both competitions, each at its own port.
        Dim Welcome As String = Ask(Ports(1), "GET / HTTP/1.0" & vbCrLf & vbCrLf)
        Assert.StartsWith("HTTP/1.0 200 Document follows", Welcome)
        Assert.Matches(":" & Ports(0) & "/home"">Ladder1</a>", Welcome)
        Assert.Matches(":" & Ports(1) & "/home"">Ladder2</a>", Welcome)
        ' A client that connects and sends nothing does not keep the others waiting.
        Using Silent As New Net.Sockets.TcpClient("127.0.0.1", Ports(0))
            ' No Content-Length is sent and url is the last field, so an exact echo shows the
            ' field ended where the sent text did.
            Dim Profile As String = Ask(Ports(0), "POST /edit_profile HTTP/1.0" & vbCrLf & vbCrLf & "name=zed&passwd1=a&passwd2=b&icq=&url=zed.example")
            Assert.Contains("name=""url"" value=""zed.example"">", Profile, StringComparison.Ordinal)
        End Using
    End Sub

    ' ShutDown ends the serving thread, and a server that never served shuts down too.
    <Fact>
    Public Sub ShutDownEndsTheServer()
        Use_New_Database()
        Start.Main({"add", "1", "Quake", "8000", "2"})
        Dim Server_List As DataSet = Start.Get_Server_List()
        Dim Pages As Construction = Start.Create_Pages(Server_List, Server_List.Tables("Servers").Rows(0))
        Dim Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        Dim Port As Integer = CType(Free.LocalEndpoint, Net.IPEndPoint).Port
        Free.Stop()
        ' The serving thread is a background thread, so a server that never stops does not keep
        ' the test run alive.
        Dim Web As New Web_server(Pages, Port)
        Dim Serving As New Threading.Thread(AddressOf Web.StartServer)
        Serving.IsBackground = True
        Serving.Start()
        Assert.Contains("About LAN-in-a-Box", Ask(Port, "GET /about HTTP/1.0" & vbCrLf & vbCrLf))
        Web.ShutDown()
        ' ShutDown must let StartServer return within five seconds.
        Assert.True(Serving.Join(5000))
        ' A server that never started shuts down without error.
        Call New Web_server(Pages, Port).ShutDown()
    End Sub

    Private Function Ask(ByVal Port As Integer, ByVal Request As String) As String
        ' Up to 50 tries 100 ms apart, about five seconds, for a listener that is not yet
        ' accepting.
        For Attempt As Integer = 1 To 50
            Try
                Using Client As New Net.Sockets.TcpClient("127.0.0.1", Port)
                    Client.ReceiveTimeout = 10000
                    Dim Bytes() As Byte = Text.Encoding.ASCII.GetBytes(Request)
                    Client.GetStream().Write(Bytes, 0, Bytes.Length)
                    ' Reads until the server closes the connection, waiting at most 10 seconds for
                    ' each read.
                    Return New IO.StreamReader(Client.GetStream()).ReadToEnd()
                End Using
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' An empty result means no attempt connected.
        Return ""
    End Function
End Class
