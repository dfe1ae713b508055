Imports DBClass

Partial Public Class Construction

#Region "Develop Pages "

    ''' <summary>
    ''' Builds the public profile of one team from the "teamid" post variable and returns the
    ''' standard page with its Replace_String placeholder swapped for this HTML. Team-level fields
    ''' (name, tag, captain, notes) are read only from row 0 of the team lookup, while the member
    ''' list walks every row of that same result.
    ''' </summary>
    Private Function Public_Team(ByVal data As data_req) As String
        ' display public team member/teamn details
        Dim answer As String
        Dim Team_Name_Info As New DataSet
        Dim Team_Member_info As New DataSet
        ' A separate Dbase instance, used only to turn the captain's player id into a name; the
        ' team itself is read through the shared Data_Base member.
        Dim DB_player As New Dbase

        Dim TeamID As String

        ' get the teamid
        TeamID = Get_Post_Var("teamid", data.Post_var)

        ' With no team id the page shows a prompt instead of querying, so a bare visit to this
        ' page never reaches the database.
        If TeamID.Equals("") Then ' no teamid provided

            answer = "<h1>Team</h1><p>" & vbCrLf
            answer = answer & "You need to click on a team name to view them."

        Else ' team id provided

            ' get team info
            Team_Name_Info = Data_Base.Get_Team_by_TeamID(ServerID, TeamID)
            ' Returns early when the lookup finds no rows; without this check the Rows(0) reads
            ' below would throw on an unknown id.
            If Team_Name_Info.Tables(0).Rows.Count = 0 Then Return Replace(Me.Create_Standard_Page(data), Replace_String, "<h1>Team</h1><p>" & vbCrLf & "There is no such team.")

            ' team name
            Dim team_name As String = Team_Name_Info.Tables(0).Rows(0).Item("TeamName")
            ' Every database value passes through Html_Encode before it is placed in the markup,
            ' so a team name such as "<b>" shows literally instead of becoming a tag.
            answer = "<h1>Team - " & Html_Encode(team_name) & "</h1>" & vbCrLf
            ' team description
            answer = answer & "<p><b>Team Profile</b> " & vbCrLf
            answer = answer & "<table width=100% border=0 cellspacing=0 cellpadding=0>" & vbCrLf
            answer = answer & "  <tr> " & vbCrLf
            answer = answer & "    <td width=100>Team Name:</td>" & vbCrLf
            answer = answer & "    <td>" & Html_Encode(team_name) & "</td>" & vbCrLf
            answer = answer & "  </tr>" & vbCrLf
            answer = answer & "  <tr> " & vbCrLf
            answer = answer & "    <td width=100>Tag:</td>" & vbCrLf
            answer += "    <td>" + Html_Encode(Team_Name_Info.Tables(0).Rows(0).Item("TeamTag")) + "</td>" + vbCrLf
            answer = answer & "  </tr>" & vbCrLf
            answer = answer & "  <tr> " & vbCrLf
            answer = answer & "    <td width=100>Captian:</td>" & vbCrLf
            ' The TeamCaptain column holds a player id, not a name, so a second query resolves it
            ' before encoding.
            answer = answer & "    <td>" & Html_Encode(DB_player.Get_Player_Name_by_PlayerID(ServerID, Team_Name_Info.Tables(0).Rows(0).Item("TeamCaptain"))) & "</td>" & vbCrLf
            answer = answer & "  </tr>" & vbCrLf
            answer = answer & "  <tr> " & vbCrLf
            answer = answer & "    <td width=100>Description:</td>" & vbCrLf
            answer += "    <td>" + Html_Encode(Team_Name_Info.Tables(0).Rows(0).Item("TeamNotes")) + "</td>" + vbCrLf
            answer = answer & "  </tr>" & vbCrLf
            answer = answer & "</table>" & vbCrLf
            ' table for members
            answer = answer & "<p>" & vbCrLf
            answer = answer & "<table width=100% cellpadding=""0"" cellspacing=""0"" border=""0"">" & vbCrLf
            answer = answer & "  <tr> " & vbCrLf
            answer = answer & "    <td valign=top width=100%> " & vbCrLf
            answer = answer & "      <p><b>Team Members</b> " & vbCrLf
            answer = answer & "      <table width=100% cellspacing=0 cellpadding=0 border=0>" & vbCrLf
            answer = answer & "        <tr> " & vbCrLf
            answer = answer & "          <td><b></b></td>" & vbCrLf
            answer = answer & "          <td><b></b></td>" & vbCrLf
            answer = answer & "        </tr>" & vbCrLf

            ' One member line per row of the team result, each taking its PlayerNick; a result
            ' with three rows lists three nicks, and the team fields above repeat across those
            ' rows but are read once.
            For x As Integer = 0 To Team_Name_Info.Tables(0).Rows.Count - 1
                answer = answer & "        <tr> " & vbCrLf
                answer += "          <td>" + Html_Encode(Team_Name_Info.Tables(0).Rows(x).Item("PlayerNick")) + "</td>" + vbCrLf
                answer = answer & "          <td>&nbsp;</td>" & vbCrLf
                answer = answer & "        </tr>" & vbCrLf
            Next

            answer = answer & "      </table>" & vbCrLf
            answer = answer & "    </td>" & vbCrLf
            answer = answer & "  </tr>" & vbCrLf
            answer = answer & "</table>"

        End If

        ' Both branches end here, so the missing-id prompt and the full profile share the same
        ' page wrapper.
        Return Replace(Me.Create_Standard_Page(data), Replace_String, answer)

    End Function
    ''' <summary>
    ''' Home page for a logged-in player: the cookie must validate as "user", then the player's team
    ''' decides between a join prompt and a summary with links, the ladder top five and the latest
    ''' five messages.
    ''' </summary>
    Private Function Player_home(ByVal data As data_req) As String
        ' external interface to player related information

        Dim answer As String

        ' Only the exact result "user" from Login_valid opens the page; any other value falls
        ' through to the error text at the end.
        If (Login_valid(data.Cookie).Equals("user")) Then
            Dim Name As String
            Dim Passwd As String
            Dim PlayerID As String
            Dim GoodLogin As Boolean = False

            ' get user/password
            Name = Get_Post_Var("name", data.Cookie.value)
            ' Name, password and player id are read from the cookie value with the same name=value
            ' parser used for form posts.
            Passwd = Get_Post_Var("passwd", data.Cookie.value)
            PlayerID = Get_Post_Var("playerid", data.Cookie.value)

            Dim TeamID As String
            ' An empty team id means the player belongs to no team, which selects the join prompt
            ' instead of the summary.
            TeamID = Data_Base.Get_Team_ID_by_PlayerID(ServerID, PlayerID)
            If TeamID.Equals("") Then

                answer = "<h1>" & Html_Encode(Name) & " home</h1>"
                answer = answer & "You are not currently in a team.  You must <a href=""/join_team"">join</a> a team to participate in the competition."

            Else
                answer = "<h1>" & Html_Encode(Name) & " home</h1>"

                ' header
                answer = answer & "<p><b>My team</b></p>"

                ' my team
                answer = answer & "<p><blockquote>View <a href=""my_team"">my team</a> in detail.</blockquote></p>" & vbCrLf

                ' Current challenge
                answer = answer & "<p><b>Current challenge</b></p>"
                answer = answer & "<p><blockquote>View my team's <a href=""current_challenge"">current challenge.</blockquote></a></p>" & vbCrLf

                ' Ladder
                answer = answer & "<p><b>Ladder top 5</b></p>"
                answer = answer & "<blockquote><table width=""500"" border=""0"" cellspacing=""0"" cellpadding=""0"">" & vbCrLf
                answer = answer & "  <tr>" & vbCrLf
                ' The ladder HTML comes pre-built from Show_Ladder; the 5 here matches the "Ladder
                ' top 5" heading.
                answer = answer & "    <td>" & Show_Ladder(5, data) & "</td>" & vbCrLf
                answer = answer & "  </tr>" & vbCrLf
                answer = answer & "</table></blockquote>"

                ' messages
                answer = answer & "<p><b>Latest 5 messages</b></p>"
                ' messages.app link
                answer = answer & "<blockquote><a href=""#"" onClick=""MyWindow=window.open('messages.app.htm','MyWindow','toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=yes,resizable=yes,width=300,height=300,left=20,top=20'); return false;"">Launch Messages.App</a> (will notify you of new incoming messages)</blockquote><p>"

                ' last five messages
                answer = answer & "<blockquote><table width=""500"" border=""0"" cellspacing=""0"" cellpadding=""0"">" & vbCrLf
                answer = answer & "  <tr>" & vbCrLf
                ' The count of 5 matches the "Latest 5 messages" heading; the full messages page
                ' calls the same builder with 0.
                answer = answer & "    <td>" & Create_Messages_Table(TeamID, 5) & "</td>" & vbCrLf
                answer = answer & "  </tr>" & vbCrLf
                answer = answer & "</table></blockquote>"

            End If

        Else
            ' Even the error text is wrapped in the standard page by the shared return below.
            answer = "Error - you must be logged in."
        End If

        Return Replace(Me.Create_Standard_Page(data), Replace_String, answer)

    End Function
    ''' <summary>
    ''' Registration in two passes: an empty post body shows a blank form, and a posted form is
    ''' checked, then either shown again with an error or used to add the player, log them in and
    ''' offer team choices.
    ''' </summary>
    Private Function Join(ByVal data As data_req) As String
        ' join a new player
        Dim answer As String

        ' Any non-empty post body goes to validation, so the blank form appears only on a plain
        ' visit.
        If (data.Post_var.Equals("")) Then
            ' display default form
            answer = "<h1>Join</h1>" & vbCrLf

            answer = answer & "<form name=""form1"" method=""post"" action=""/join""><table width=""100"" border=""0"">"
            answer = answer & "<tr><td>Name</td><td><input type=""text"" name=""name""></td></tr>"
            answer = answer & "<tr><td>Password</td><td><input type=""password"" name=""passwd1""></td></tr>"
            answer = answer & "<tr><td>Confirm<br>Password</td><td><input type=""password"" name=""passwd2""></td></tr>"
            answer = answer & "<tr><td>ICQ</td><td><input type=""text"" name=""icq""></td></tr>"
            answer = answer & "<tr><td>url</td><td><input type=""text"" name=""url""></td></tr>"
            answer = answer & "</tr></table><p><input type=""submit"" name=""Join"" value=""Join""></form>"
        Else
            ' add new player
            Dim Name As String
            Dim Passwd1 As String
            Dim Passwd2 As String
            Dim ICQ As String
            Dim Url As String
            Dim PlayerID As String

            Name = Get_Post_Var("name", data.Post_var)
            Passwd1 = Get_Post_Var("passwd1", data.Post_var)
            Passwd2 = Get_Post_Var("passwd2", data.Post_var)
            ICQ = Get_Post_Var("icq", data.Post_var)
            Url = Get_Post_Var("url", data.Post_var)

            ' The lookup uses the name and password together, so a non-empty id means that exact
            ' pair already exists; the same name with a different password returns an empty id and
            ' passes this check.
            PlayerID = Data_Base.Get_Player_ID(ServerID, Name, Passwd1)

            ' All three conditions are evaluated together, but the nested checks below report only
            ' the first failure in the order name, password match, duplicate; an empty name with
            ' mismatched passwords shows only "You must enter a name."
            If Name.Equals("") Or Not Passwd1.Equals(Passwd2) Or Not PlayerID.Equals("") Then
                ' display form with error message

                answer = "<h1>Join</h1>" & vbCrLf

                If Name.Equals("") Then
                    answer = answer & "You must enter a name."
                Else
                    If Not Passwd1.Equals(Passwd2) Then
                        answer = answer & "You must enter your password twice."
                    Else
                        If Not PlayerID.Equals("") Then
                            answer = answer & "The player name and password is already taken. Try a different name or password."
                        End If
                    End If
                End If

                answer = answer & "<form name=""form1"" method=""post"" action=""/join""><table width=""100"" border=""0"">"
                ' The refilled form restores the encoded name, ICQ and url, while both password
                ' boxes stay empty and must be typed again.
                answer = answer & "<tr><td>Name</td><td><input type=""text"" name=""name"" value=""" & Html_Encode(Name) & """></td></tr>"
                answer = answer & "<tr><td>Password</td><td><input type=""password"" name=""passwd1""></td></tr>"
                answer = answer & "<tr><td>Confirm<br>Password</td><td><input type=""password"" name=""passwd2""></td></tr>"
                answer = answer & "<tr><td>ICQ</td><td><input type=""text"" name=""icq"" value=""" & Html_Encode(ICQ) & """></td></tr>"
                answer = answer & "<tr><td>url</td><td><input type=""text"" name=""url"" value=""" & Html_Encode(Url) & """></td></tr>"
                answer = answer & "</tr></table><p><input type=""submit"" name=""Join"" value=""Join""></form>"
            Else
                ' variables are good - add player

                ' add new player
                PlayerID = Me.Data_Base.Add_Player(ServerID, Name, "", Passwd1, "", ICQ, Url)
                ' Reached only after Add_Player returns the new player's id, which the two forms
                ' below carry.
                answer = "<h1>Join</h1>" & vbCrLf
                answer = answer & "Success!<p>"

                ' give user option to create a team
                answer = answer & "<p>" & vbCrLf
                answer = answer & "<form name=""new_team"" method=""post"" action=""new_team"">" & vbCrLf
                ' The id rides in a hidden field, and the link below submits this form by script,
                ' so following it posts player_id to new_team.
                answer = answer & "  <input type=""hidden"" name=""player_id"" value=""" & PlayerID & """>" & vbCrLf
                answer = answer & "</form>" & vbCrLf
                answer = answer & "<p>Click <a href=""javascript:document.new_team.submit()"">here</a> to create a new team for others to join.</p>"

                ' give user option to join a team
                answer = answer & "<form name=""join_team"" method=""post"" action=""join_team"">" & vbCrLf
                ' The same hidden-id pattern, posting to join_team instead.
                answer = answer & "  <input type=""hidden"" name=""player_id"" value=""" & PlayerID & """>" & vbCrLf
                answer = answer & "</form>" & vbCrLf
                answer = answer & "<p>Click <a href=""javascript:document.join_team.submit()"">here</a> to join an existing team.</p>"

                ' the new player is logged in, so that creating or joining a team knows who it is
                Return Replace(Me.Create_Standard_Page(data, "login", New_Session(Name, Passwd1, PlayerID)), Replace_String, answer)

            End If

        End If

        ' Reached by the blank form and by every error branch; the success branch has already
        ' returned with a new session.
        Return Replace(Me.Create_Standard_Page(data), Replace_String, answer)

    End Function
    ''' <summary>
    ''' Lists all messages for the logged-in player's team, using the same cookie check and team
    ''' lookup as the home page.
    ''' </summary>
    Private Function Display_messages(ByVal data As data_req) As String
        ' display messages for this player
        Dim answer As String

        If Login_valid(data.Cookie).Equals("user") Then

            Dim Playername As String
            Dim Playerpasswd As String
            Dim PlayerID As Integer
            Dim TeamID As String

            Playername = Get_Post_Var("name", data.Cookie.value)
            Playerpasswd = Get_Post_Var("passwd", data.Cookie.value)
            ' PlayerID is declared Integer, so the cookie string is converted implicitly here, and
            ' a non-numeric value throws.
            PlayerID = Get_Post_Var("playerid", data.Cookie.value)

            ' get the Team ID for this player
            TeamID = Data_Base.Get_Team_ID_by_PlayerID(ServerID, PlayerID)

            ' With no team there are no messages to show, so a join prompt replaces the list.
            If TeamID.Equals("") Then
                answer = "<p><h1>Messages</h1></p>" & vbCrLf
                answer = answer & "You are not currently in a team.  You must <a href=""/join_team"">join</a> a team to read messages."
            Else
                answer = "<p><h1>Messages</h1></p>" & vbCrLf

                ' messages.app link
                answer = answer & "<a href=""#"" onClick=""MyWindow=window.open('messages.app.htm','MyWindow','toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=yes,resizable=yes,width=300,height=300,left=20,top=20'); return false;"">Launch Messages.App</a> (will notify you of new incoming messages)<p>"

                ' display messages
                answer = answer & Create_Messages_Table(TeamID, 0)
            End If

        Else
            answer = "Error - you must be logged in."
        End If

        Return Replace(Me.Create_Standard_Page(data), Replace_String, answer)

    End Function
    Private Function Messages_App(ByVal data As data_req) As String
        ' messages.app is a content page that runs independently of the rest of the web site
        ' It refreshes every minute. It provides a means for player to wait for requests to join teams, etc
        Dim answer As String
        ' Starts as False and becomes True once any team row is processed; it decides whether the
        ' link to the full messages page is shown.
        Dim count As New Boolean
        count = False

        ' This page checks only that the cookie carries a name; it does not call Login_valid.
        If Get_Post_Var("name", data.Cookie.value).Equals("") Then
            Return "You must be logged in to use the Messages.App"
        End If

        Dim Playername As String
        Dim Playerpasswd As String
        Dim PlayerID As String
        Dim GoodLogin As Boolean = False

        ' get user/password
        Playername = Get_Post_Var("name", data.Cookie.value)
        Playerpasswd = Get_Post_Var("passwd", data.Cookie.value)
        PlayerID = Get_Post_Var("playerid", data.Cookie.value)

        ' The style sheet goes inline because this page is not wrapped by Create_Standard_Page.
        answer = Standard_Style_Sheet & vbCrLf
        ' login detail
        answer = answer & "<center>Logged in as <b>" & Html_Encode(Playername) & "</b></center><p>"

        ' display server time
        answer = answer & "<center>" & Server_Time() & "</center><p>"

        ' get all the teams this player is in
        Dim Player_Teams As DataSet
        ' The lookup takes only the player id, with no ServerID, so its rows can come from several
        ' servers, each row heading its block with a ServerName.
        Player_Teams = Data_Base.Get_Teams_for_Player(PlayerID)

        ' display all the outstanding challenges for all team this player belongs to
        Dim current_teamID As Integer
        For x As Integer = 0 To Player_Teams.Tables(0).Rows.Count - 1
            answer += "<p><b>" + Html_Encode(Player_Teams.Tables(0).Rows(x)("ServerName")) + "</b><br>" + vbCrLf
            ' MemberTeamID is converted implicitly to Integer before being passed to the
            ' outstanding-challenge table builder.
            current_teamID = Player_Teams.Tables(0).Rows(x)("MemberTeamID")
            answer = answer & Create_Outstanding_Challenge_Messages_Table(current_teamID)
            count = True
        Next

        ' With zero team rows the page holds only the login line, server time and timing line,
        ' without the reply link.
        If count Then
            answer = answer & "<p><center>Click " & _
                              "<a href=""#"" onClick=""MyWindow=window.open('messages','core','toolbar=yes," & _
                                                                                             "location=yes," & _
                                                                                             "directories=yes," & _
                                                                                             "status=yes," & _
                                                                                             "menubar=yes," & _
                                                                                             "scrollbars=yes," & _
                                                                                             "resizable=yes'); return false;"">here</a> " & _
                              "to respond any messages displayed above.</center>"
        End If

        ' Ticks count 100-nanosecond units, so dividing by 10,000,000 gives seconds; a gap of
        ' 2,500,000 ticks since Start_time prints 0.25.
        answer = answer & "<p><center>Page generated in " & ((Now.Ticks - Start_time) / 10000000.0).ToString & " seconds."

        ' The result is the header plus the Standard_Messages template with its "[insert
        ' messages]" marker replaced, not the standard site page.
        Return Me.Create_header & Replace(Me.Standard_Messages, "[insert messages]", answer)

    End Function
    ''' <summary>
    ''' Profile editing follows the same two-pass pattern as Join: an empty post shows the form, and
    ''' a posted form is validated, then shown again with an error or saved for the player id taken
    ''' from the cookie.
    ''' </summary>
    Private Function Edit_Profile(ByVal data As data_req) As String
        ' Edit a players profile
        Dim answer As String

        ' cookie should already be validated for this page

        If (data.Post_var.Equals("")) Then
            ' display default form
            answer = "<h1>Edit profile</h1>" & vbCrLf

            answer = answer & "<form name=""form1"" method=""post"" action=""/edit_profile""><table width=""100"" border=""0"">"
            answer = answer & "<tr><td>Name</td><td><input type=""text"" name=""name""></td></tr>"
            answer = answer & "<tr><td>New Password</td><td><input type=""text"" name=""passwd1""></td></tr>"
            answer = answer & "<tr><td>Confirm New<br>Password</td><td><input type=""text"" name=""passwd2""></td></tr>"
            answer = answer & "<tr><td>ICQ</td><td><input type=""text"" name=""icq""></td></tr>"
            answer = answer & "<tr><td>url</td><td><input type=""text"" name=""url""></td></tr>"
            answer = answer & "</tr></table><p><input type=""submit"" name=""Save"" value=""Save""></form>"
        Else
            ' update profile
            Dim Name As String
            Dim Passwd1 As String
            Dim Passwd2 As String
            Dim ICQ As String
            Dim Url As String

            Name = Get_Post_Var("name", data.Post_var)
            Passwd1 = Get_Post_Var("passwd1", data.Post_var)
            Passwd2 = Get_Post_Var("passwd2", data.Post_var)
            ICQ = Get_Post_Var("icq", data.Post_var)
            Url = Get_Post_Var("url", data.Post_var)

            answer = "<h1>Edit profile</h1>" & vbCrLf

            ' Only two checks apply here, name first and then password match; unlike Join, there
            ' is no lookup for an existing name and password pair.
            If Name.Equals("") Or Not Passwd1.Equals(Passwd2) Then
                ' display form with error message

                If Name.Equals("") Then
                    answer = answer & "You must enter a name."
                Else
                    If Not Passwd1.Equals(Passwd2) Then
                        answer = answer & "You must enter your password twice."
                    End If
                End If

                answer = answer & "<form name=""form1"" method=""post"" action=""/edit_profile""><table width=""100"" border=""0"">"
                answer = answer & "<tr><td>Name</td><td><input type=""text"" name=""name"" value=""" & Html_Encode(Name) & """></td></tr>"
                answer = answer & "<tr><td>Password</td><td><input type=""text"" name=""passwd1""></td></tr>"
                answer = answer & "<tr><td>Confirm<br>Password</td><td><input type=""text"" name=""passwd2""></td></tr>"
                answer = answer & "<tr><td>ICQ</td><td><input type=""text"" name=""icq"" value=""" & Html_Encode(ICQ) & """></td></tr>"
                answer = answer & "<tr><td>url</td><td><input type=""text"" name=""url"" value=""" & Html_Encode(Url) & """></td></tr>"
                answer = answer & "</tr></table><p><input type=""submit"" name=""Join"" value=""Join""></form>"


            Else

                ' The player id comes from the cookie, not the form, and CInt throws if it is not
                ' numeric.
                Data_Base.Update_Player(CInt(Get_Post_Var("playerid", data.Cookie.value)), Name, Passwd1, ICQ, Url)
                ' The confirmation echoes every saved value, password included, each passed
                ' through Html_Encode.
                answer = answer & "Success!<p>Updated as " & Html_Encode(Name) & "," & Html_Encode(Passwd1) & "," & Html_Encode(ICQ) & "," & Html_Encode(Url)

            End If

        End If

        Return Replace(Me.Create_Standard_Page(data), Replace_String, answer)

    End Function
    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull.Value into an empty string, so null database
    ''' columns print as nothing instead of throwing.
    ''' </summary>
    Private Function Html_Encode(ByVal value As Object) As String
        ' converts a value to text that displays literally inside HTML content or attributes
        Dim text As String = Convert.ToString(value)
        ' The ampersand must be replaced first; if it came later, the "&lt;" made from "<" would
        ' become "&amp;lt;" and show as literal text.
        text = text.Replace("&", "&amp;")
        text = text.Replace("<", "&lt;")
        text = text.Replace(">", "&gt;")
        ' Quotes are escaped because values are also placed inside value="..." attributes in the
        ' refilled forms, where a raw quote would end the attribute early.
        text = text.Replace("""", "&quot;")
        text = text.Replace("'", "&#39;")
        Return text
    End Function

#End Region

End Class
