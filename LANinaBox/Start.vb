Imports System.Net
Imports System.Threading

' The program's start. In its working folder it creates LIAB.mdb from LIAB.sql when the file is
' missing, then adds a competition ("add ID NAME PORT PLAYERS"), deletes one with all its data
' ("delete ID"), or, with no command, serves every competition on its own port.
Public Module Start

    Public Sub Main(ByVal args() As String)
        If Not IO.File.Exists("LIAB.mdb") Then Create_Database()

        Dim Data_Base As New Dbase
        If args.Length = 0 Then
            For Each Server_Thread As Thread In Serve()
                Server_Thread.Join()
            Next
        ElseIf args(0) = "add" And args.Length = 5 Then
            Data_Base.Add_Server(CInt(args(1)), args(2), CInt(args(3)), CInt(args(4)))
        ElseIf args(0) = "delete" And args.Length = 2 Then
            Data_Base.Delete_Server(CInt(args(1)))
        Else
            Console.WriteLine("Usage: LANinaBox.exe [add ID NAME PORT PLAYERS | delete ID]")
        End If
    End Sub

    ' Runs each statement of LIAB.sql on a new LIAB.mdb.
    Private Sub Create_Database()
        Dim myDb As New DBClass.OLEDatabase
        myDb.Filename = "LIAB.mdb"
        myDb.CreateDatabase(DBClass.OLEDatabase.DBVersion.Access2000)
        For Each Statement As String In IO.File.ReadAllText("LIAB.sql").Split(";"c)
            If Statement.Trim() <> "" Then
                myDb.SQL = Statement.Trim()
                myDb.ExecSQL()
            End If
        Next
    End Sub

    ' The competitions as the welcome page and /get_server_list read them: table "Servers" with
    ' ServerID, ServerName, ServerPort, the address and the status ("Running" once served).
    Public Function Get_Server_List() As DataSet
        Dim Server_List As DataSet = New Dbase().Get_Server_List()
        Server_List.Tables(0).TableName = "Servers"
        Server_List.Tables("Servers").Columns.Add("ServerAddress")
        Server_List.Tables("Servers").Columns.Add("ServerStatus")
        Return Server_List
    End Function

    ' The pages of one competition, with its theme and its response and play times.
    Public Function Create_Pages(ByVal Server_List As DataSet, ByVal Server As DataRow) As Construction
        Dim Data_Base As New Dbase
        Dim Pages As New Construction
        Pages.ServerID = CInt(Server("ServerID"))
        Pages.Server_List = Server_List
        Pages.Site_IP_Address = Site_IP_Address()
        Pages.Refresh_Server_Theme()
        Pages.Response_required_time = CInt(Data_Base.Get_Server_TTR(Pages.ServerID))
        Pages.Play_required_time = CInt(Data_Base.Get_Server_TTP(Pages.ServerID))
        Return Pages
    End Function

    ' Starts a web server for each competition, each on a thread of its own.
    Public Function Serve() As List(Of Thread)
        Dim Server_List As DataSet = Get_Server_List()
        Dim Server_Threads As New List(Of Thread)
        For Each Server As DataRow In Server_List.Tables("Servers").Rows
            Dim Pages As Construction = Create_Pages(Server_List, Server)
            Dim Web As New Web_server(Pages, CInt(Server("ServerPort")))
            Dim Server_Thread As New Thread(AddressOf Web.StartServer)
            Server_Thread.IsBackground = True
            Server_Thread.Start()
            Server_Threads.Add(Server_Thread)
            Server("ServerAddress") = Pages.Site_IP_Address
            Server("ServerStatus") = "Running"
            Console.WriteLine("Serving " & CStr(Server("ServerName")) & " at http://" & Pages.Site_IP_Address & ":" & CStr(Server("ServerPort")) & "/home")
        Next
        Return Server_Threads
    End Function

    ' This machine's LAN address, the host that the welcome page's links point at.
    Private Function Site_IP_Address() As String
        For Each Card As NetworkInformation.NetworkInterface In NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            For Each Unicast As NetworkInformation.UnicastIPAddressInformation In Card.GetIPProperties().UnicastAddresses
                If Unicast.Address.AddressFamily = Sockets.AddressFamily.InterNetwork And Not IPAddress.IsLoopback(Unicast.Address) Then Return Unicast.Address.ToString()
            Next
        Next
        Return Dns.GetHostName()
    End Function

End Module
