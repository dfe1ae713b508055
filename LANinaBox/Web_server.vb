Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Data

Public Class Web_server
	Private Number_of_hits As Integer = 0
	Dim l_ClientDataSocket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.IP)
	Dim l_iRetval As Integer = 0
	Dim l_iDataPort As Integer = 80
	Private m_iRecvTimeout As Integer = 3000
	Dim l_strOutputData As String = ""
	' operation response

	Private l_strResponseData As String = ""
	' Response - holds recieved data from the socket

	Private l_HTTPListener As System.Net.Sockets.TcpListener
	' 'listens' and waits for connections to the socket.

	Private Pages As Construction
	Public Data_sent As Long
	Public Time_spent_processing As Long
	Private Start_time As Long
	Public Hits As Long

	Public Sub New(ByRef In_pages As Construction, ByVal port As Integer)
		Pages = In_pages
		l_iDataPort = port
	End Sub

	''' <summary>
	''' Takes effect only at the next StartServer.
	''' </summary>
	Public Sub SetPort(ByVal port As Integer)
		l_iDataPort = port
	End Sub


	Public Sub ShutDown()
		If Not l_HTTPListener Is Nothing Then
			l_HTTPListener.Stop()
		End If
		If Not l_ClientDataSocket Is Nothing Then
			' Only a connected socket can be shut down; any socket is closed.
			If l_ClientDataSocket.Connected Then l_ClientDataSocket.Shutdown(SocketShutdown.Both)
			l_ClientDataSocket.Close()
		End If
	End Sub

	Public Sub StartServer()
		l_HTTPListener = New System.Net.Sockets.TcpListener(l_iDataPort)
		' An upper bound of 4096 gives 4097 bytes, and each read fills at most 4096, so the last
		' byte stays zero.
		Dim Receive(4096) As Byte
		l_ClientDataSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, m_iRecvTimeout)
		Try
			l_HTTPListener.Start()
		Catch
			MsgBox("Unable to start the server." & vbCr & vbLf & "Is another application is already using port " & l_iDataPort.ToString & "?", MsgBoxStyle.Critical)
			Exit Sub
		End Try

		While (1)
			Try
				Dim ReceivedString As String = ""
				Receive.Initialize()
				' Only the bytes that each read receives are decoded below, so no byte of an earlier
				' request or of the cleared buffer reaches this one.
				System.Array.Clear(Receive, 0, 4096)


				' Polling with DoEvents keeps the form responsive while no client is waiting,
				' because this loop never returns.
				While Not l_HTTPListener.Pending
					System.Windows.Forms.Application.DoEvents()
				End While

				l_ClientDataSocket = l_HTTPListener.AcceptSocket
				' A client that sends nothing holds the server for the timeout at most.
				l_ClientDataSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, m_iRecvTimeout)
				Dim Received_bytes As Integer = l_ClientDataSocket.Receive(Receive, 4096, SocketFlags.None)

				ReceivedString = System.Text.Encoding.ASCII.GetString(Receive, 0, Received_bytes)
				' Only bytes that have already arrived are read; it does not wait for more.
				While (l_ClientDataSocket.Available > 0)
					Received_bytes = l_ClientDataSocket.Receive(Receive, 4096, SocketFlags.None)
					ReceivedString &= System.Text.Encoding.ASCII.GetString(Receive, 0, Received_bytes)
				End While

				Start_time = Now.Ticks
				Dim Returned_data() As Byte
				Try
					Returned_data = Pages.Response(ReceivedString)
				Catch ex As Exception
					Returned_data = System.Text.Encoding.ASCII.GetBytes("Internal error.<p>" & ex.ToString)
				End Try

				l_ClientDataSocket.Send(Returned_data)
				Data_sent += (Returned_data.Length)
				Time_spent_processing += (Now.Ticks - Start_time) * 10L
				Hits += 1

				l_ClientDataSocket.Close()
				l_ClientDataSocket = Nothing
			Catch ex As InvalidOperationException
				' ShutDown stopped the listener, so there is nothing more to serve.
				Exit Sub
			Catch ex As Exception
				' A client that timed out or went away still has its socket closed.
				If Not l_ClientDataSocket Is Nothing Then l_ClientDataSocket.Close()
			End Try
		End While
	End Sub

	' Pause for delay 100 nanoseconds
	Private Sub pause(ByVal delay As Integer)
		' The delay is in 100-nanosecond ticks, so 10000 waits 1 ms.
		Dim [resume] As Long = Now.Ticks + delay
		While Now.Ticks < [resume]
			System.Windows.Forms.Application.DoEvents()
		End While
	End Sub

	Private Sub Write_Log(ByVal e As EndPoint)
		Console.WriteLine(IPAddress.Parse(CType(e, IPEndPoint).Address.ToString).ToString & ":" & CType(e, IPEndPoint).Port.ToString & "," & Data_sent.ToString)
	End Sub
End Class
