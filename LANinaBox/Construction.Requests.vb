Imports DBClass

Partial Public Class Construction



	''' <summary>
	''' Holds one cookie's name and value. After Read_cookie, the value is no longer the raw cookie
	''' text but the session string "name=…&amp;passwd=…&amp;playerid=…&amp;", which callers read
	''' with Get_Post_Var.
	''' </summary>
	Private Structure Cookie
		Dim name As String
		Dim value As String
	End Structure

	''' <summary>
	''' One request as Parse_data builds it: the path, the login cookie, the form body with a
	''' trailing "&amp;", the method, any parse error and the raw request text. Clear_data starts
	''' every field at "".
	''' </summary>
	Private Structure data_req
		Dim File As String
		Dim Cookie As Cookie
		Dim Post_var As String
		Dim Error_string As String
		Dim Requesting_ip As String
		Dim Request_type As String
		Dim Incoming As String
	End Structure

	''' <summary>
	''' Builds an HTML table with one MessageText row for each outstanding challenge message whose
	''' stored response text matches neither the Accept nor the Decline text that
	''' Translate_Message_Response gives for a Challenge_made message. If at least one row is
	''' written, an autostarting beep.wav embed follows the table. With no rows, the empty table is
	''' still returned.
	''' </summary>
	Private Function Create_Outstanding_Challenge_Messages_Table(ByVal TeamID As Integer) As String
		Dim Message_Database As New Dbase
		Dim new_table, Team_Name_Send, Team_Name_Receive As String
		Dim Play_Sound As Boolean
		Dim DataForThisTeam As DataSet
		Dim x As Integer = 0
		Play_Sound = False
		DataForThisTeam = Message_Database.Get_All_Outstanding_Challenge_Messages(TeamID)

		new_table = "<table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"">" & vbCrLf
		For x = 0 To DataForThisTeam.Tables(0).Rows.Count - 1
			Team_Name_Send = DataForThisTeam.Tables(0).Rows(x)("MessageTeamSend")
			Team_Name_Receive = DataForThisTeam.Tables(0).Rows(x)("MessageTeamReceive")
			' Both texts are rebuilt for each row and compared with Equals, so a stored response
			' drops the row only if it matches one of them character for character.
			If Not (DataForThisTeam.Tables(0).Rows(x)("MessageResponseText").Equals(Translate_Message_Response(Clsglobals.Challenge.Accept, Clsglobals.Message_Type.Challenge_made, Team_Name_Receive, Team_Name_Send, 0)) Or DataForThisTeam.Tables(0).Rows(x)("MessageResponseText").Equals(Translate_Message_Response(Clsglobals.Challenge.Decline, Clsglobals.Message_Type.Challenge_made, Team_Name_Receive, Team_Name_Send, 0))) Then
				new_table &= "  <tr>" & vbCrLf
				' MessageText goes into the cell as stored, so it can carry the links and forms
				' that Translate_Message and Translate_Message_Response build.
				new_table += "    " + "<td>" + DataForThisTeam.Tables(0).Rows(x)("MessageText") + "</td>" + vbCrLf
				new_table &= "  </tr>" & vbCrLf
				Play_Sound = True
			End If
		Next
		new_table &= "</table>"

		' Play_Sound is set by any shown row, so the page gets one beep however many rows there
		' are.
		If Play_Sound = True Then
			new_table &= "<embed controller=""FALSE"" src=""sounds/beep.wav"" autostart=""TRUE"" loop=""FALSE""> " & vbCrLf
			new_table &= "</embed>"
		End If

		Return new_table
	End Function


	''' <summary>
	''' Turns a message type into the text shown to a team. Fixed sentences need no lookups,
	''' challenge and result types fetch team names by ID, and player types fetch the name of
	''' MessagePlayerSend. Any type not listed returns "".
	''' </summary>
	Public Function Translate_Message(ByVal MessageType As Integer, ByVal MessageTeamSend As Integer, ByVal MessageTeamReceive As Integer, ByVal MessagePlayerSend As Integer) As String

		Dim Message_Database As New Dbase
		Dim Team_Name_Send, Team_Name_Receive, first_part As String

		Select Case MessageType
			Case Clsglobals.Message_Type.game_paused
				Return "All games are paused.  You cannot issue challenges while games are paused."
			Case Clsglobals.Message_Type.game_resumed
				Return "All games have been resumed.  You can now issues challenges."
			Case Clsglobals.Message_Type.shutdown
				Return "Server going down, thanks for playing."
			Case Clsglobals.Message_Type.Challenged_issued
				' The names are fetched crosswise: Team_Name_Send comes from MessageTeamReceive
				' and Team_Name_Receive from MessageTeamSend, and each goes to Team_Link with the
				' ID it was fetched by.
				Team_Name_Send = Message_Database.Get_Team_Name_by_TeamID(ServerID, MessageTeamReceive)
				Team_Name_Receive = Message_Database.Get_Team_Name_by_TeamID(ServerID, MessageTeamSend)
				first_part = "Challenge issued to "
				Return Team_Link(Team_Name_Send, MessageTeamReceive, first_part)
			Case Clsglobals.Message_Type.Challenge_made
				Team_Name_Send = Message_Database.Get_Team_Name_by_TeamID(ServerID, MessageTeamReceive)
				Team_Name_Receive = Message_Database.Get_Team_Name_by_TeamID(ServerID, MessageTeamSend)
				' With team 3 as MessageTeamSend and team 5 as MessageTeamReceive, the text is
				' Team_Link's text for team 5, then " has challenged ", then Team_Link for team 3
				' given that text as its leading part, then a full stop.
				first_part = Team_Link(Team_Name_Send, MessageTeamReceive, "") & " has challenged "
				Return Team_Link(Team_Name_Receive, MessageTeamSend, first_part) & "."
			Case Clsglobals.Message_Type.Challenge_accepted
				Return "Challenge accepted."
			Case Clsglobals.Message_Type.Challenge_rejected
				Return "Challenge rejected."
			Case Clsglobals.Message_Type.Result_sent
				Team_Name_Send = Message_Database.Get_Team_Name_by_TeamID(ServerID, MessageTeamReceive)
				Team_Name_Receive = Message_Database.Get_Team_Name_by_TeamID(ServerID, MessageTeamSend)
				' Only the team with ID MessageTeamReceive is named, followed by " has entered a
				' result.".
				first_part = Team_Link(Team_Name_Send, MessageTeamReceive, "") & " has entered a result."
				Return first_part
			Case Clsglobals.Message_Type.Result_accepted
				Return "Result accepted.  Your ranking has been adjusted."
			Case Clsglobals.Message_Type.Result_disputed
				Team_Name_Send = Message_Database.Get_Team_Name_by_TeamID(ServerID, MessageTeamReceive)
				Team_Name_Receive = Message_Database.Get_Team_Name_by_TeamID(ServerID, MessageTeamSend)
				first_part = "Result is disputed by "
				' Names the team with ID MessageTeamSend between the fixed prefix and the request
				' to contact the administrator.
				Return Team_Link(Team_Name_Receive, MessageTeamSend, first_part) & ", please contact the administrator to resolve the dispute."
			Case Clsglobals.Message_Type.Result_dispute_resolved
				Return "Result dispute has been resolved.  Your ranking has been adjusted."
			Case Clsglobals.Message_Type.Challenge_not_answered_reject
				Return "You did not respond in time.  Challenge rejected."
			Case Clsglobals.Message_Type.Result_not_answered_loose
				Return "You did not respond in time.  Default to loss."
			Case Clsglobals.Message_Type.Result_not_answered_accept
				Return "You did not respond in time.  Default to accept score."
			Case Clsglobals.Message_Type.Team_created
				Return "Team created."
			Case Clsglobals.Message_Type.Team_captain
				' The player cases ignore both team IDs and name the player MessagePlayerSend; the
				' Team_Name_Send local just holds that player's name.
				Team_Name_Send = Message_Database.Get_Player_Name_by_PlayerID(ServerID, MessagePlayerSend)
				Return Team_Name_Send & " has been appointed Team Capitan."
			Case Clsglobals.Message_Type.Team_apply
				Team_Name_Send = Message_Database.Get_Player_Name_by_PlayerID(ServerID, MessagePlayerSend)
				Return Team_Name_Send & " has applied to join your team."
			Case Clsglobals.Message_Type.Team_add
				Team_Name_Send = Message_Database.Get_Player_Name_by_PlayerID(ServerID, MessagePlayerSend)
				Return Team_Name_Send & " has been added to your team."
			Case Clsglobals.Message_Type.Team_kick
				Team_Name_Send = Message_Database.Get_Player_Name_by_PlayerID(ServerID, MessagePlayerSend)
				Return Team_Name_Send & " has been kicked from your team."
			Case Else
				Return ""
		End Select
	End Function

	''' <summary>
	''' Gives the extra text under a message. For Challenge_made and Result_sent with
	''' No_Response_Needed it builds two hidden POST forms with Accept and Decline links. For
	''' Challenge_accepted it builds one form leading to the result entry. An Accept or Decline
	''' gives a fixed past-tense sentence. Every other pair of type and response ends at the final
	''' Return "".
	''' </summary>
	Public Function Translate_Message_Response(ByVal MessageResponse As Integer, ByVal MessageType As Integer, ByVal MessageTeamSend As Integer, ByVal MessageTeamReceive As Integer, ByVal MessagePlayerSend As Integer) As String
		Dim Displayed_text As String
		Select Case MessageType
			Case Clsglobals.Message_Type.Challenge_made
				Select Case MessageResponse
					Case message_responses.No_Response_Needed
						' The forms are named accept and decline so the links below can submit
						' them through document.accept and document.decline. MessageTeamReceive
						' goes in roundchallenger and MessageTeamSend in rounddefender.
						Displayed_text = "<form name=""accept"" method=""post"" action=""accept_challenge"">"
						Displayed_text += "  <input type=""hidden"" name=""roundchallenger"" value=""" & MessageTeamReceive.ToString & """>"
						Displayed_text += "  <input type=""hidden"" name=""rounddefender"" value=""" & MessageTeamSend.ToString & """ > "
						Displayed_text += "</form>"
						Displayed_text += "<form name=""decline"" method=""post"" action=""decline_challenge"">"
						Displayed_text += "  <input type=""hidden"" name=""roundchallenger"" value=""" & MessageTeamReceive.ToString & """>"
						Displayed_text += "  <input type=""hidden"" name=""rounddefender"" value=""" & MessageTeamSend.ToString & """ > "
						Displayed_text += "</form>"

						Displayed_text += "Do you accept the challenge? <a href=""javascript:document.accept.submit()"">Accept</a> / "
						Displayed_text += "<a href=""javascript:document.decline.submit()"">Decline</a>"
						' The deadline is Now plus Response_required_time minutes at the moment
						' this text is built, in 12-hour form with an AM/PM marker, so the time
						' shown is the one from when the text was made.
						Displayed_text += "<p>You must respond by " & Format(Now.AddMinutes(Response_required_time), "hh:mm tt d MMM yyyy") & "."
						Return Displayed_text
					Case message_responses.Accept
						Return "You accepted the challenge."
					Case message_responses.Decline
						Return "You rejected the challenge."
				End Select
			Case Clsglobals.Message_Type.Challenge_accepted
				Select Case MessageResponse
					Case message_responses.No_Response_Needed
						Displayed_text += "<form name=""result"" method=""post"" action=""enter_result"">"
						Displayed_text += "  <input type=""hidden"" name=""roundchallenger"" value=""" & MessageTeamReceive.ToString & """>"
						Displayed_text += "  <input type=""hidden"" name=""rounddefender"" value=""" & MessageTeamSend.ToString & """ > "
						Displayed_text += "</form>"

						Displayed_text += "<a href=""javascript:document.result.submit()"">Enter result.</a>"
						' A result deadline uses Play_required_time instead of
						' Response_required_time.
						Displayed_text += "<p>You must enter a result by " & Format(Now.AddMinutes(Play_required_time), "hh:mm tt d MMM yyyy") & "."
						Return Displayed_text
					Case message_responses.Accept
						Return "You entered a result."
				End Select
			Case Clsglobals.Message_Type.Result_sent
				Select Case MessageResponse
					Case message_responses.No_Response_Needed
						' These carry roundchallenger and rounddefender, the same field names that
						' Accept_Result and Decline_Result read back from the post body.
						Displayed_text = "<form name=""accept"" method=""post"" action=""accept_result"">"
						Displayed_text += "  <input type=""hidden"" name=""roundchallenger"" value=""" & MessageTeamReceive.ToString & """>"
						Displayed_text += "  <input type=""hidden"" name=""rounddefender"" value=""" & MessageTeamSend.ToString & """ > "
						Displayed_text += "</form>"
						Displayed_text += "<form name=""decline"" method=""post"" action=""decline_result"">"
						Displayed_text += "  <input type=""hidden"" name=""roundchallenger"" value=""" & MessageTeamReceive.ToString & """>"
						Displayed_text += "  <input type=""hidden"" name=""rounddefender"" value=""" & MessageTeamSend.ToString & """ > "
						Displayed_text += "</form>"

						Displayed_text += "Do you accept the result? <a href=""javascript:document.accept.submit()"">Accept</a> / "
						Displayed_text += "<a href=""javascript:document.decline.submit()"">Decline</a>"
						Displayed_text += "<p>You must respond by " & Format(Now.AddMinutes(Response_required_time), "hh:mm tt d MMM yyyy") & ".<p>"
						Return Displayed_text
					Case message_responses.Accept
						Return "You accepted the result."
					Case message_responses.Decline
						Return "You disputed the result."
				End Select
		End Select
		' Reached by every type, and every response within a listed type, that no case above
		' returned for.
		Return ""
	End Function

	''' <summary>
	''' Reads name and passwd from the form body. On a good login it answers with the page header, a
	''' login cookie holding a new session, and a meta refresh that moves the browser on at once. On
	''' a bad one it returns the standard login page with the error put in place of Replace_String.
	''' </summary>
	Private Function Check_login(ByVal data As data_req) As String

		Dim login, password As String
		Dim playerid As String

		login = Get_Post_Var("name", data.Post_var)
		password = Get_Post_Var("passwd", data.Post_var)

		playerid = Data_Base.Get_Player_ID(ServerID, login, password)

		If Data_Base.Check_Login(ServerID, login, password) Then
			' Create_cookie ends with a blank line, so the html and head that follow are sent as
			' the body of the reply.
			Check_login = Standard_Page_HTML_Header & Create_cookie("login", New_Session(login, password, playerid), "") & _
			"<html>" & vbCrLf & _
			"<head>" & vbCrLf & _
			"<title>" & Site_Name & "</title>" & vbCrLf

			' Only the exact login "admin" is sent to /home; every other login goes to
			' /player_home.
			If login = "admin" Then
				Check_login += "<meta http-equiv=""refresh"" content=""0; Url=/home"">"
			Else
				Check_login += "<meta http-equiv=""refresh"" content=""0; Url=/player_home"">"
			End If


		Else
			Check_login = Replace(Create_Standard_Page(data, "login", "false"), Replace_String, "<p><error>Login Failed.</error><p>")
		End If
	End Function

	' Keeps a login here and gives the random session that its cookie carries instead.
	Private Function New_Session(ByVal login As String, ByVal password As String, ByVal playerid As String) As String
		' The "N" format gives 32 hex digits with no hyphens, so the session is one token with no
		' "&" or "=" in it.
		Dim session As String = Guid.NewGuid().ToString("N")
		' The stored string uses the form-body layout and ends in "&", because Get_Post_Var finds
		' the end of each value at the next "&", and the last field, playerid, would otherwise
		' have none. Login_valid later reads name and passwd back from this string for its
		' database check.
		Sessions(session) = "name=" & login & "&passwd=" & password & "&playerid=" & playerid & "&"
		Return session
	End Function

	''' <summary>
	''' Returns "failed", "admin" or "user". A login cookie whose value is "false", or an unnamed
	''' cookie with no name field, fails at once. Otherwise the name and password in the session are
	''' checked against the database on every call. Only the name "admin" on the login cookie gives
	''' "admin".
	''' </summary>
	Private Function Login_valid(ByVal login_cookie As Cookie) As String
		If login_cookie.name.Equals("login") And login_cookie.value.Equals("false") Then
			Return "failed"
		End If

		If login_cookie.name.Equals("") And Get_Post_Var("name", login_cookie.value).Equals("") Then
			Return "failed"
		End If

		If Not Data_Base.Check_Login(ServerID, Get_Post_Var("name", login_cookie.value), Get_Post_Var("passwd", login_cookie.value)) Then
			Return "failed"
		End If

		If login_cookie.name.Equals("login") And Get_Post_Var("name", login_cookie.value).Equals("admin") Then
			Return "admin"
		End If

		Return "user"
	End Function

	Private Function Login_pannel(ByVal login_cookie As Cookie) As String
		Dim Login_form As String
		Dim playerid As String = ""
		Dim teamname As String = ""
		' Login_valid runs twice here, each time with its own database check. Both "user" and
		' "admin" get the logged-in block.
		If Login_valid(login_cookie).Equals("user") Or Login_valid(login_cookie).Equals("admin") Then
			Login_form = "Logged in as <b>" & Get_Post_Var("name", login_cookie.value) & "</b>" & vbCrLf

			playerid = Get_Post_Var("playerid", login_cookie.value)
			' A session without a playerid shows only the name and the logout button.
			If Not playerid.Equals("") Then

				teamname = Data_Base.Get_Team_Name(ServerID, playerid)
				' Get_Team_Name gives "" for a player in no team, which switches the panel to the
				' join and create links.
				If teamname.Equals("") Then
					Login_form += "<br>You are not currently in a team.  Would you like to <a href=""/join_team"">join</a> or <a href=""/new_team"">create</a> a team?"
				Else
					Login_form += "<br>Currently playing with <b>" & Html_Encode(teamname) & "</b>" & vbCrLf
				End If

			End If

			Login_form += "<form method=""post"" action=""/logout"">" & vbCrLf
			Login_form += "<p><input type=""image"" src=""/images/logout.gif"">" & vbCrLf
			Login_form += "</form>" & vbCrLf
		Else
			' When not logged in, the form posts name and passwd to /check_login, the field names
			' Check_login reads.
			Login_form = "<form method=""post"" action=""/check_login"">" & vbCrLf
			Login_form += "Login <input type=""text"" name=""name"" size=""10""><br>" & vbCrLf
			Login_form += "Password <input type=""password"" name=""passwd"" size=""10"">" & vbCrLf
			Login_form += "<p><input type=""image"" src=""/images/login.gif"">" & vbCrLf
			Login_form += "</form>" & vbCrLf
			Login_form += "</p><a href=""join"">Join now!</a>"
		End If
		Return Login_form
	End Function

	''' <summary>
	''' Sets the login cookie to the text "false", expiring now, then redirects to /home. On later
	''' requests that value names no session, so Read_cookie leaves the cookie value empty.
	''' </summary>
	Private Function Logout(ByVal data As data_req) As String
		Logout = Standard_Page_HTML_Header & Create_cookie("login", "false", CStr(Now)) & _
		"<html>" & vbCrLf & _
		"<head>" & vbCrLf & _
		"<title>" & Site_Name & "</title>" & vbCrLf & _
		"<meta http-equiv=""refresh"" content=""0; Url=/home"">"
	End Function

	''' <summary>
	''' Turns CRLF line breaks into &lt;BR&gt; and every "&lt;DIR&gt;" marker into "/".
	''' </summary>
	Public Function HTMLify(ByVal html As String) As String
		html = html.Replace(vbCrLf, "<BR>")
		html = html.Replace("<DIR>", "/")
		Return html
	End Function

	''' <summary>
	''' Decodes a form value. "+" becomes a space first, then each listed %XX code becomes its
	''' character. Because "+" is handled before "%2B", an encoded plus ends up as "+". Codes not in
	''' the list, such as %20, stay as they are.
	''' </summary>
	Private Function dePost(ByVal post_var As String) As String
		post_var = Replace(post_var, "+", " ")
		post_var = Replace(post_var, "%21", "!")
		post_var = Replace(post_var, "%22", """")
		post_var = Replace(post_var, "%23", "#")
		post_var = Replace(post_var, "%24", "$")
		post_var = Replace(post_var, "%25", "%")
		post_var = Replace(post_var, "%26", "&")
		post_var = Replace(post_var, "%27", "'")
		post_var = Replace(post_var, "%28", "(")
		post_var = Replace(post_var, "%29", ")")
		post_var = Replace(post_var, "%2A", "*")
		post_var = Replace(post_var, "%2B", "+")
		post_var = Replace(post_var, "%2C", ",")
		post_var = Replace(post_var, "%2D", "-")
		post_var = Replace(post_var, "%2F", "/")
		post_var = Replace(post_var, "%3A", ":")
		post_var = Replace(post_var, "%3B", ";")
		post_var = Replace(post_var, "%3C", "<")
		post_var = Replace(post_var, "%3D", "=")
		post_var = Replace(post_var, "%3E", ">")
		post_var = Replace(post_var, "%3F", "?")
		post_var = Replace(post_var, "%40", "@")
		post_var = Replace(post_var, "%5B", "[")
		post_var = Replace(post_var, "%5C", "\")
		post_var = Replace(post_var, "%5D", "]")
		post_var = Replace(post_var, "%5E", "^")
		post_var = Replace(post_var, "%5F", "_")
		post_var = Replace(post_var, "%60", "`")
		post_var = Replace(post_var, "%7B", "{")
		post_var = Replace(post_var, "%7C", "|")
		post_var = Replace(post_var, "%7D", "}")
		post_var = Replace(post_var, "%7E", "~")
		post_var = Replace(post_var, "%0D", Chr(13))
		post_var = Replace(post_var, "%0A", Chr(10))

		' Runs after all decoding, so a returned value never holds a double quote; "%22" also ends
		' up as a single quote.
		post_var = Replace(post_var, """", "'")

		' A Nothing or empty value comes back as "".
		If post_var = Nothing Then post_var = ""
		Return post_var
	End Function

	''' <summary>
	''' Older reader that adds each cookie name as a column of a "cookie" table and each value as a
	''' row.
	''' </summary>
	Private Function Read_cookie_old(ByVal incoming As String) As DataSet
		Dim new_data As New DataSet
		Dim value, name As String
		Dim value_array(0) As String
		new_data.Tables.Add("cookie")
		Dim string_pos As Integer
		' "Cookie:" is 7 characters and the +8 also skips the space after it. When the header is
		' absent, IndexOf gives -1, so the position is 7.
		string_pos = incoming.IndexOf("Cookie:") + 8
		If string_pos = 7 Then Return new_data

		Do Until incoming.Substring(string_pos, 1).Equals(Chr(13))
			Do Until incoming.Substring(string_pos, 1).Equals("=")
				name += incoming.Substring(string_pos, 1)
				string_pos += 1
			Loop
			new_data.Tables("cookie").Columns.Add(name)
			string_pos += 1
			Do Until (incoming.Substring(string_pos, 1).Equals(";") Or incoming.Substring(string_pos, 1).Equals(Chr(13)))
				value += incoming.Substring(string_pos, 1)
				string_pos += 1
			Loop
			value_array(0) = value
			new_data.Tables("cookie").Rows.Add(value_array)
		Loop

		Return new_data
	End Function

	''' <summary>
	''' Walks the Cookie header from after "Cookie: " up to the carriage return, reading name=value
	''' pairs separated by ";". Only a cookie named login is kept: its value is decrypted and looked
	''' up in Sessions, and the stored session string becomes the value. With no Cookie header or no
	''' login cookie, the name and value are both "".
	''' </summary>
	Private Function Read_cookie(ByVal incoming As String) As Cookie
		Dim raw_cookie As New Cookie
		Dim value, name As String
		Dim string_pos As Integer
		string_pos = incoming.IndexOf("Cookie:") + 8
		' Same -1 + 8 = 7 test as in Read_cookie_old.
		If string_pos = 7 Then
			raw_cookie.name = ""
			raw_cookie.value = ""
			Return raw_cookie
		End If

		raw_cookie.name = ""
		raw_cookie.value = ""
		' The header line must end with a carriage return, or Substring runs past the end of the
		' text. Parse_data appends one to POST requests before calling here.
		Do Until incoming.Substring(string_pos, 1).Equals(Chr(13))
			' Each cookie is read on its own, without the "; " before it.
			name = ""
			value = ""
			Do Until incoming.Substring(string_pos, 1).Equals("=")
				' Semicolons and spaces are left out of the name. For "Cookie: theme=blue;
				' login=AB12", the second pass skips "; " and reads the name login and the value
				' AB12.
				If Not incoming.Substring(string_pos, 1).Equals(";") And Not incoming.Substring(string_pos, 1).Equals(" ") Then name += incoming.Substring(string_pos, 1)
				string_pos += 1
			Loop
			string_pos += 1
			Do Until (incoming.Substring(string_pos, 1).Equals(";") Or incoming.Substring(string_pos, 1).Equals(Chr(13)))
				value += incoming.Substring(string_pos, 1)
				string_pos += 1
			Loop

			' The login cookie carries a session; its login is the value. A cookie that this run of
			' the program did not make does not decrypt or names no session, so it logs no one in.
			If name.Equals("login") Then
				raw_cookie.name = name
				Try
					deCrypt.SeedPhrase = ""
					deCrypt.EncryptedText = value
					deCrypt.DecryptASCII()
					' A login cookie whose session is unknown still sets the name to login, with
					' the value left "".
					If Sessions.ContainsKey(deCrypt.PlainText) Then raw_cookie.value = Sessions(deCrypt.PlainText)
				Catch
				End Try
			End If

		Loop

		Return raw_cookie
	End Function

	''' <summary>
	''' FileMode.Open throws when the file is missing, and Web_File relies on that exception to try
	''' its next folder. An empty file gives an empty array, and the Finally closes the stream even
	''' when reading throws.
	''' </summary>
	Private Function ReadFile(ByVal selection As String) As Byte()
		Dim fs As New System.IO.FileStream(selection, IO.FileMode.Open) ' Open the file as a sequence of bytes
		Dim sr As New IO.BinaryReader(fs)
		Dim sFileContents() As Byte = New Byte() {} ' will contain the file contents, none for an empty file
		Try
			sr.BaseStream.Seek(0, IO.SeekOrigin.Begin) ' start at beginning
			Do Until sr.BaseStream.Position >= sr.BaseStream.Length
				' ReadBytes asks for the whole length at once, so for an ordinary file the loop
				' body runs once.
				sFileContents = sr.ReadBytes(fs.Length)
			Loop

		Finally
			fs.Close()
		End Try
		Return sFileContents
	End Function

	'++++++++++++++++++++++++++++++++++++++++++++++++++++
	'+ Read the requested file and return it as a byte +
	'+ array, works for both binary and ASCII files.   +
	'++++++++++++++++++++++++++++++++++++++++++++++++++++
	Private Function Web_File(ByVal data As data_req) As Byte()
		Try
			' Every ".." is removed from the path before it is joined to a folder, and "/" becomes
			' "\". A request for /images/logout.gif reads Theme_directory & "\images\logout.gif"
			' first, then "web_root\images\logout.gif".
			data.File = Replace(data.File, "..", "")
			Web_File = ReadFile(Theme_directory & Replace(data.File, "/", "\"))
		Catch
			Try
				Web_File = ReadFile("web_root" & Replace(data.File, "/", "\"))
			Catch
				' When both reads throw, the body is the fixed "404 - Document not found." text.
				Web_File = System.Text.ASCIIEncoding.ASCII.GetBytes("404 - Document not found.")
			End Try
		End Try
		' A status line and an empty line come first, as browsers take no answer without them.
		Web_File = System.Text.ASCIIEncoding.ASCII.GetBytes("HTTP/1.0 200 Document follows" & vbCrLf & vbCrLf).Concat(Web_File).ToArray()
	End Function

	''' <summary>
	''' Returns the whole file with a CRLF appended; a missing file throws to the caller.
	''' </summary>
	Private Function Load_Text_File(ByVal Location As String) As String
		Dim TextLine As String
		Dim objReader As System.IO.StreamReader
		objReader = System.IO.File.OpenText(Location)
		TextLine = TextLine & objReader.ReadToEnd() & vbCrLf
		objReader.Close()
		Return TextLine
	End Function

	''' <summary>
	''' The current UTC time goes in both Date and Expires, so browsers treat the page as already
	''' expired. No blank line ends this block, so more headers or the blank line must follow.
	''' </summary>
	Private Function Create_header() As String
		Create_header = "HTTP/1.0 200 Document follows" & vbCrLf & _
		 "Server: LAN-in-a-Box" & vbCrLf & _
		 "Content-type: text/html" & vbCrLf & _
		 "Date: " & Format(Now.ToUniversalTime, "ddd, dd MMM yyyy HH:mm:ss") & " GMT" & vbCrLf & _
		 "Expires: " & Format(Now.ToUniversalTime, "ddd, dd MMM yyyy HH:mm:ss") & " GMT" & vbCrLf & _
		 "Connection: close" & vbCrLf
	End Function

	''' <summary>
	''' Encrypts the value with enCrypt before it goes in the cookie; Read_cookie reverses this with
	''' deCrypt. The two CRLFs end the header block, so this must be the last header written.
	''' </summary>
	Private Function Create_cookie(ByVal name As String, ByVal value As String, ByVal expires As String) As String

		enCrypt.PlainText = value
		enCrypt.EncryptASCII()
		value = enCrypt.EncryptedText
		Create_cookie = "Set-Cookie: " & name & "=" & value & "; path=/; expires=" & expires & vbCrLf & vbCrLf
	End Function


	''' <summary>
	''' All fields start as "" so callers can call Equals on any field without a null check.
	''' </summary>
	Private Function Clear_data() As data_req
		Dim return_data As data_req
		return_data.File = ""
		return_data.Cookie.name = ""
		return_data.Cookie.value = ""
		return_data.Post_var = ""
		return_data.Error_string = ""
		return_data.Requesting_ip = ""
		return_data.Request_type = ""
		return_data.Incoming = ""
		Return return_data
	End Function

	''' <summary>
	''' Looks for "GET" first, then "POST". IndexOf gives -1 when a word is absent, so the +4 and +5
	''' give 3 and 4. The path runs from after the method and its space to the next space, so "GET
	''' /home HTTP/1.0" gives "/home". With neither method, only Error_string, Incoming and the
	''' cookie are set.
	''' </summary>
	Private Function Parse_data(ByVal incoming As String) As data_req
		Dim new_data As data_req
		Dim filename As String
		Dim post_var As String
		new_data = Clear_data()
		new_data.Incoming = incoming
		filename = ""
		Dim string_pos As Integer = incoming.IndexOf("GET") + 4
		If string_pos = 3 Then
			string_pos = incoming.IndexOf("POST") + 5
			If string_pos = 4 Then
				new_data.Error_string = "Error - Neither GET nor POST found."
			Else
				new_data.Request_type = "POST"
				Do Until incoming.Substring(string_pos, 1).Equals(" ")
					filename += incoming.Substring(string_pos, 1)
					string_pos += 1
				Loop
				new_data.File = filename
				' extract the post_varables
				string_pos = incoming.IndexOf(Chr(13) & Chr(10) & Chr(13) & Chr(10)) + 4
				' The body starts after the first blank line (CRLF CRLF) and runs to the next
				' carriage return or to the end.
				post_var = ""
				' A carriage return is added to the local copy so the loop always stops. Incoming
				' already holds the text without it.
				incoming &= Chr(13)
				Do Until (string_pos = incoming.Length Or incoming.Substring(string_pos, 1).Equals(Chr(13)))
					post_var += incoming.Substring(string_pos, 1)
					string_pos += 1
				Loop
				' The trailing "&" lets Get_Post_Var find the end of the last field.
				new_data.Post_var = post_var & "&"
			End If
		Else
			new_data.Request_type = "GET"
			Do Until incoming.Substring(string_pos, 1).Equals(" ")
				filename += incoming.Substring(string_pos, 1)
				string_pos += 1
			Loop

			new_data.File = filename
			new_data.Post_var = ""
		End If
		new_data.Cookie = Read_cookie(incoming)
		Return new_data
	End Function

	''' <summary>
	''' Returns the decoded value of var_name from an "a=1&amp;b=2&amp;" string, or "" when var_name
	''' is absent. For "name=bob&amp;passwd=x&amp;" and "name", var_Length is 5 and the match is at
	''' 0, so the value starts at 5. The next "&amp;" from 5 is at 8, which gives "bob".
	''' </summary>
	Private Function Get_Post_Var(ByVal var_name As String, ByVal post_vars As String) As String
		Dim var_Length As Integer
		Dim var_value_start As Integer
		var_Length = var_name.Length + 1
		var_value_start = post_vars.IndexOf(var_name) + var_Length
		var_name += "="
		' An absent name makes IndexOf give -1, so var_value_start equals var_Length - 1, the case
		' that returns "".
		If var_value_start <> var_Length - 1 Then
			' The end search uses var_name with "=" added. Without a later "&", IndexOf gives -1
			' and Substring throws, which is why the body and session strings end in "&".
			Get_Post_Var = dePost(post_vars.Substring(var_value_start, post_vars.IndexOf("&", post_vars.IndexOf(var_name) + var_Length) - var_value_start))
		Else
			Get_Post_Var = ""
		End If
	End Function

End Class
