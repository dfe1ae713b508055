Partial Public Class Construction

    ''' <summary>
    ''' Accepts a result entered for a challenge. It checks the login, the two posted team IDs, that
    ''' the player's team is one of them, and that a round is waiting on a result. It then marks the
    ''' round accepted, answers the latest Result_sent message with the scores, adds ranking points
    ''' and sets both teams Free. A failed check returns the standard page with its message in place
    ''' of Replace_String and changes no data.
    ''' </summary>
    Private Function Accept_Result(ByVal data As data_req) As String

        Dim svr_message As String, round_ID As String, reply_string As String
        Dim team_one_ID As String, team_two_ID As String, LastMessageID As String, player_team_ID As String
        Dim ds As New DataSet
        Dim score_one As String, score_two As String

        'Validate the login.
        If Login_valid(data.Cookie).Equals("failed") Then
            ' Only "failed" from Login_valid stops here; both "user" and "admin" carry on.
            svr_message = "<h1>Enter result</h1>" & vbCrLf
            svr_message = svr_message & "You can only accept a result in response to a challenge."
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, svr_message)
            Return reply_string
        End If

        'Get the team IDs.
        team_one_ID = Get_Post_Var("roundchallenger", data.Post_var)
        ' roundchallenger and rounddefender are the hidden fields that Translate_Message_Response
        ' writes into its Result_sent forms.
        team_two_ID = Get_Post_Var("rounddefender", data.Post_var)
        ' The player ID comes from the session string in the cookie value, not from the form; Val
        ' turns a missing ID into 0.
        player_team_ID = Data_Base.Get_Team_ID_by_PlayerID(ServerID, Val(Get_Post_Var("playerid", data.Cookie.value)))

        'Validate data: a challenge of the player's team.
        If team_one_ID.Equals("") Or team_two_ID.Equals("") Or Not (player_team_ID.Equals(team_one_ID) Or player_team_ID.Equals(team_two_ID)) Then
            ' The team test compares text, so the team ID as returned must equal the posted text
            ' exactly: "7" matches "7" but not "07".
            svr_message = "<h1>Enter result</h1>" & vbCrLf
            svr_message = svr_message & "You can only accept a result in response to a challenge."
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, svr_message)
            Return reply_string
        End If

        'Get the round ID.
        round_ID = Data_Base.Get_RoundID_For_Pending_Result(ServerID, _
            CInt(team_one_ID), CInt(team_two_ID))

        'Validate data.
        If round_ID.Equals("") Then
            ' An empty round ID means no round for this pair is waiting on a result, which sends
            ' the user the message about results already entered or defaulted. Below here, CInt
            ' throws on posted IDs that are not numbers.
            svr_message = "<h1>Enter result</h1>" & vbCrLf
            svr_message = svr_message & _
                "There is no challenge without a result.  " & _
                "Check that someone hasn't already entered a result for this challenge or a default result has been entered."
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, svr_message)
            Return reply_string
        End If

        'Accept the result.
        ds = Data_Base.Get_Round(ServerID, CInt(round_ID))
        ' The scores are read before Accept_Result runs and are used for both the message text and
        ' the ranking points. Rows(0) assumes Get_Round finds the round just looked up.
        score_one = ds.Tables(0).Rows(0).Item("RoundChallengerScore")
        score_two = ds.Tables(0).Rows(0).Item("RoundDefenderScore")
        ' The round is marked accepted before the message and ranking steps, so if a later step
        ' throws, the acceptance stays.
        Data_Base.Accept_Result(ServerID, CInt(round_ID))

        '******** MESSAGE SENT TO THE CHALLENGER *********

        'Find the last message ID.
        LastMessageID = Data_Base.Get_Latest_MessageID(ServerID, _
            message_ids.Result_sent, _
            CInt(team_one_ID), CInt(team_two_ID))

        'Send a thank-you message to the challenger.
        Dim team1_name As String
        ' The two names are fetched only for the score line of the new message.
        Dim team2_name As String
        team1_name = Data_Base.Get_Team_Name_by_TeamID(ServerID, team_one_ID)
        team2_name = Data_Base.Get_Team_Name_by_TeamID(ServerID, team_two_ID)
        ' msg2 answers the latest Result_sent message between the pair, found through
        ' Get_Latest_MessageID. msg1 is the Result_accepted text built with team_two_ID as sender
        ' and team_one_ID as receiver.
        Dim msg2 As String = Translate_Message_Response(message_responses.Accept, _
            message_ids.Result_sent, CInt(team_one_ID), CInt(team_two_ID), 0)
        Dim msg1 As String = Translate_Message(message_ids.Result_accepted, _
            CInt(team_two_ID), CInt(team_one_ID), 0)
        ' The new message text is msg1 followed by a score line, so teams Reds and Blues scoring 3
        ' and 1 end it with "<br>Reds 3, Blues 1". The deadline string is Now plus
        ' Response_required_time minutes.
        Data_Base.Send_Message_Response(ServerID, CInt(LastMessageID), _
            message_ids.Result_sent, msg2, _
            CInt(team_one_ID), CInt(team_two_ID), _
            message_ids.Result_sent, _
            msg1 & "<br>" & Html_Encode(team1_name) & " " & score_one _
            & ", " & Html_Encode(team2_name) & " " & score_two, _
            Translate_Message_Response(message_responses.No_Response_Needed, _
            message_ids.Result_accepted, CInt(team_two_ID), CInt(team_one_ID), 0), _
            Now.AddMinutes(Response_required_time).ToString)

        'Increase the ranking score.
        Dim ranking_score As Integer, ranking_score_two As Integer
        ' Val reads each score as a number, with text that starts with no digits counted as 0. The
        ' higher score gives its team 10 points and a tie gives both teams 5. So 3 to 1 adds 10 to
        ' the challenger only, and 2 to 2 adds 5 to each team.
        If Val(score_one) > Val(score_two) Then
            ' Each change reads the team's current score and writes it back with the points added.
            ranking_score = Data_Base.Get_Ranking_Score(ServerID, _
                CInt(team_one_ID))
            Data_Base.Set_Team_RankingScore(ServerID, _
                CInt(team_one_ID), ranking_score + 10)
        ElseIf Val(score_one) < Val(score_two) Then
            ranking_score = Data_Base.Get_Ranking_Score(ServerID, _
                CInt(team_two_ID))
            Data_Base.Set_Team_RankingScore(ServerID, _
                CInt(team_two_ID), ranking_score + 10)
        ElseIf Val(score_one) = Val(score_two) Then
            ' In a tie both teams are read and written separately, each gaining 5.
            ranking_score = Data_Base.Get_Ranking_Score(ServerID, _
                CInt(team_one_ID))
            Data_Base.Set_Team_RankingScore(ServerID, _
                CInt(team_one_ID), ranking_score + 5)
            ranking_score_two = Data_Base.Get_Ranking_Score(ServerID, _
                CInt(team_two_ID))
            Data_Base.Set_Team_RankingScore(ServerID, _
                CInt(team_two_ID), ranking_score_two + 5)
        End If

        'Set both players to free.
        Data_Base.Change_Team_Status(CInt(team_one_ID), "Free")
        ' Both teams are set to Free whatever the scores were.
        Data_Base.Change_Team_Status(CInt(team_two_ID), "Free")

        'Create and return the page.
        svr_message = "<h1>Enter result</h1>" & vbCrLf
        ' Reached only after every update above has run.
        svr_message = svr_message & "Result accepted."
        reply_string = Replace(Create_Standard_Page(data), _
            Replace_String, svr_message)
        Return reply_string

    End Function

    ''' <summary>
    ''' Disputes an entered result. It runs the same login, team and round checks as Accept_Result,
    ''' marks the round disputed through Dispute_Result, and answers the latest Result_sent message.
    ''' Scores, ranking points and team statuses are not changed here.
    ''' </summary>
    Private Function Decline_Result(ByVal data As data_req) As String

        Dim svr_message As String, round_ID As String, reply_string As String
        Dim team_one_ID As String, team_two_ID As String, LastMessageID As String, player_team_ID As String

        'Validate the login.
        If Login_valid(data.Cookie).Equals("failed") Then
            svr_message = "<h1>Enter result</h1>" & vbCrLf
            svr_message = svr_message & "You can only dispute a result in response to a challenge."
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, svr_message)
            Return reply_string
        End If

        'Get the team IDs.
        team_one_ID = Get_Post_Var("roundchallenger", data.Post_var)
        team_two_ID = Get_Post_Var("rounddefender", data.Post_var)
        ' As in Accept_Result, the player ID comes from the cookie, and the player's team must
        ' equal one of the two posted IDs as text.
        player_team_ID = Data_Base.Get_Team_ID_by_PlayerID(ServerID, Val(Get_Post_Var("playerid", data.Cookie.value)))

        'Validate data: a challenge of the player's team.
        If team_one_ID.Equals("") Or team_two_ID.Equals("") Or Not (player_team_ID.Equals(team_one_ID) Or player_team_ID.Equals(team_two_ID)) Then
            ' The same guard wording is used for a bad login and for a team mismatch, so the user
            ' cannot tell the two apart.
            svr_message = "<h1>Enter result</h1>" & vbCrLf
            svr_message = svr_message & "You can only dispute a result in response to a challenge."
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, svr_message)
            Return reply_string
        End If

        'Get the round ID.
        round_ID = Data_Base.Get_RoundID_For_Pending_Result(ServerID, _
            CInt(team_one_ID), CInt(team_two_ID))

        'Validate data.
        If round_ID.Equals("") Then
            ' An empty round ID means no pending result for this pair; nothing is disputed in that
            ' case.
            svr_message = "<h1>Enter result</h1>" & vbCrLf
            svr_message = svr_message & _
                "There is no challenge without a result.  " & _
                "Check that someone hasn't already entered a result for this challenge or a default result has been entered."
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, svr_message)
            Return reply_string
        End If

        'Decline the result.
        Data_Base.Dispute_Result(ServerID, CInt(round_ID))

        'Find the last message ID.
        LastMessageID = Data_Base.Get_Latest_MessageID(ServerID, _
            message_ids.Result_sent, _
            CInt(team_one_ID), CInt(team_two_ID))

        'Send a message to the challenger.
        Dim msg1 As String = Translate_Message_Response(message_responses.Decline, _
            message_ids.Result_sent, CInt(team_one_ID), CInt(team_two_ID), 0)
        ' msg1, built just above, answers the Result_sent message with the Decline text. msg2 is
        ' the Result_disputed text with team_two_ID as sender, which is the team Translate_Message
        ' names as the disputer.
        Dim msg2 As String = Translate_Message(message_ids.Result_disputed, _
            CInt(team_two_ID), CInt(team_one_ID), 0)
        ' The response part under the new message comes from Translate_Message_Response for
        ' Result_disputed.
        Dim msg3 As String = Translate_Message_Response(message_responses.No_Response_Needed, _
            message_ids.Result_disputed, CInt(team_two_ID), CInt(team_one_ID), 0)
        ' The reply and the new message go out in one call, keyed by the latest Result_sent
        ' message ID between the pair, with a deadline of Now plus Response_required_time minutes.
        Data_Base.Send_Message_Response(ServerID, CInt(LastMessageID), _
            message_ids.Result_sent, msg1, _
            CInt(team_one_ID), CInt(team_two_ID), _
            message_ids.Result_sent, _
            msg2, _
            msg3, _
            Now.AddMinutes(Response_required_time).ToString)

        'Create and return the page.
        svr_message = "<h1>Enter result</h1>" & vbCrLf
        ' Shown after the round was marked and the message sent.
        svr_message = svr_message & "Result disputed.  The administrator has been notified.  Contract the administrator to resolve the dispute."
        reply_string = Replace(Create_Standard_Page(data), _
            Replace_String, svr_message)
        Return reply_string

    End Function

    ''' <summary>
    ''' Shows the current challenge of the logged-in player's team, using the first row that
    ''' Get_Challenge returns for the cookie's player ID. There is no login check. CInt throws when
    ''' the session holds no numeric playerid. With no rows, it shows the no-challenge page instead.
    ''' </summary>
    Private Function Current_Challenge(ByVal data As data_req) As String

        Dim svr_message As String, reply_string As String
        Dim team_one_ID As String, team_two_ID As String, round_time As String
        Dim server As String, ds As DataSet, password As String, adminpassword As String, notes As String

        'Get the challenge.
        ds = Data_Base.Get_Challenge(ServerID, CInt(Get_Post_Var("playerid", data.Cookie.value)))

        'Is there a challenge.
        If ds.Tables(0).Rows.Count = 0 Then
            'No challenge.
            svr_message = "<h1>Current Challenge</h1><p>" & vbCrLf
            ' No rows means no challenge, and the method returns before any row is read.
            svr_message = svr_message & "There are no current challenges.  You need to challenge a team."
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, svr_message)
            Return reply_string
        Else
            'Get the challenge details.
            team_one_ID = ds.Tables(0).Rows(0).Item("RoundChallenger")
            ' Only the first row is used, even if Get_Challenge returns more than one.
            team_two_ID = ds.Tables(0).Rows(0).Item("RoundDefender")
            round_time = ds.Tables(0).Rows(0).Item("RoundTime")
            server = ds.Tables(0).Rows(0).Item("RoundGameServer")
            password = ds.Tables(0).Rows(0).Item("RoundClientPassword")
            adminpassword = ds.Tables(0).Rows(0).Item("RoundAdminPassword")
            notes = ds.Tables(0).Rows(0).Item("RoundNotes")
        End If

        svr_message = "<h1>Current Challenge</h1>" & vbCrLf
        ' RoundStatus comes from the same first row and heads the table.
        svr_message = svr_message & "<b>" & ds.Tables(0).Rows(0).Item("RoundStatus") & "</b>"
        svr_message = svr_message & "<table width=" & Chr(34) & "400" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & ">"
        svr_message = svr_message & "<tr><td>Challenger</td><td>" & Html_Encode(Data_Base.Get_Team_Name_by_TeamID(ServerID, team_one_ID)) & "</td></tr>"
        svr_message = svr_message & "<tr><td>Defender</td><td>" & Html_Encode(Data_Base.Get_Team_Name_by_TeamID(ServerID, team_two_ID)) & "</td></tr>"
        svr_message = svr_message & "<tr><td>Time</td><td>" & Html_Encode(round_time) & "</td></tr>"
        svr_message = svr_message & "<tr><td>Game Server</td><td>" & Html_Encode(server) & "</td></tr>"
        ' Both game passwords are shown to the team, each passed through Html_Encode like the
        ' other values.
        svr_message = svr_message & "<tr><td>Client Password</td><td>" & Html_Encode(password) & "</td></tr>"
        svr_message = svr_message & "<tr><td>Admin Password</td><td>" & Html_Encode(adminpassword) & "</td></tr>"
        svr_message = svr_message & "<tr><td>Notes (map, server settings, etc)</td><td>" & Html_Encode(notes) & "</td></tr>"
        svr_message = svr_message & "</tr></table>"


        'Create and return the page.
        reply_string = Replace(Create_Standard_Page(data), _
            Replace_String, svr_message)
        Return reply_string

    End Function

    ''' <summary>
    ''' Older team page that looks up the team ID first, then the team row by that ID, then the
    ''' members by team name. An empty team ID returns the no-team page.
    ''' </summary>
    Private Function My_Team_old(ByVal data As data_req) As String

        'Displays all the teammates and links that come with it.
        Dim reply_string As String, Team_ID As String, playerid As String, Team_name As String
        Dim ds As New DataSet, ds2 As New DataSet, i As Integer, DB1 As New Dbase
        Dim DB2 As New Dbase

        'Get the Team ID.
        playerid = Get_Post_Var("playerid", data.Cookie.value)
        ' CInt throws when the session holds no numeric playerid.
        Team_ID = Data_Base.Get_Team_ID_by_PlayerID(ServerID, CInt(playerid))

        'Is the player in a team.
        If Team_ID.Equals("") Then
            'No team.
            reply_string = "<h1>My Team</h1><p>" & vbCrLf
            reply_string = reply_string & "You are not currently in a team.  You must <a href=" & Chr(34) & "/join_team" & Chr(34) & ">join</a> a team to read messages."
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, reply_string)
            Return reply_string
        End If

        'Get team name.
        ds2 = Data_Base.Get_Team(CInt(Team_ID))
        ' This Get_Team call takes only the team ID, unlike the ServerID and player ID form used
        ' in My_Team.
        Team_name = ds2.Tables(0).Rows(0).Item("TeamName")

        reply_string = "<h1>My Team - " & Team_name & "</h1>" & vbCrLf
        reply_string = reply_string & "<p>Team is currently ranked #.<br>" & vbCrLf
        reply_string = reply_string & "<p><b>Team Profile</b> " & vbCrLf
        reply_string = reply_string & "<table width=100% border=0 cellspacing=0 cellpadding=0>" & vbCrLf
        reply_string = reply_string & "  <tr> " & vbCrLf
        reply_string = reply_string & "    <td width=100>Team Name:</td>" & vbCrLf
        reply_string = reply_string & "    <td>" & Team_name & "</td>" & vbCrLf
        reply_string = reply_string & "  </tr>" & vbCrLf
        reply_string = reply_string & "  <tr> " & vbCrLf
        reply_string = reply_string & "    <td width=100>Tag:</td>" & vbCrLf
        reply_string = reply_string & "    <td>" & ds2.Tables(0).Rows(0).Item("TeamTag") & "</td>" & vbCrLf
        reply_string = reply_string & "  </tr>" & vbCrLf
        reply_string = reply_string & "  <tr> " & vbCrLf
        reply_string = reply_string & "    <td width=100>Captian:</td>" & vbCrLf
        reply_string = reply_string & "    <td>" & DB1.Get_Player_Name_by_PlayerID(ServerID, CInt(ds2.Tables(0).Rows(0).Item("TeamCaptain"))) & "</td>" & vbCrLf
        reply_string = reply_string & "  </tr>" & vbCrLf
        reply_string = reply_string & "  <tr> " & vbCrLf
        reply_string = reply_string & "    <td width=100>Description:</td>" & vbCrLf
        reply_string = reply_string & "    <td>" & ds2.Tables(0).Rows(0).Item("TeamNotes") & "</td>" & vbCrLf
        reply_string = reply_string & "  </tr>" & vbCrLf
        reply_string = reply_string & "</table>" & vbCrLf
        reply_string = reply_string & "<p>" & vbCrLf
        reply_string = reply_string & "<table width=100% cellpadding=" & Chr(34) & "0" & Chr(34) & " cellspacing=" & Chr(34) & "0" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & ">" & vbCrLf
        reply_string = reply_string & "  <tr> " & vbCrLf
        reply_string = reply_string & "    <td valign=top width=100%> " & vbCrLf
        reply_string = reply_string & "      <p><b>Team Members</b> " & vbCrLf
        reply_string = reply_string & "      <table width=100% cellspacing=0 cellpadding=0 border=0>" & vbCrLf
        reply_string = reply_string & "        <tr> " & vbCrLf
        reply_string = reply_string & "          <td><b>Player Name</b></td>" & vbCrLf
        reply_string = reply_string & "          <td><b>Status</b></td>" & vbCrLf
        reply_string = reply_string & "        </tr>" & vbCrLf
        'Get the team members.
        ds = DB2.Get_Team_Members_Detailed(ServerID, Team_name)
        'Go through each member getting details.
        For i = 0 To ds.Tables(0).Rows.Count - 1
            ' One table row per member from Get_Team_Members_Detailed, showing PlayerNick and an
            ' empty status cell.
            reply_string = reply_string & "        <tr> " & vbCrLf
            reply_string = reply_string & "          <td>" & ds.Tables(0).Rows(i).Item("PlayerNick") & "</td>" & vbCrLf
            reply_string = reply_string & "          <td>&nbsp;</td>" & vbCrLf
            reply_string = reply_string & "        </tr>" & vbCrLf
        Next
        reply_string = reply_string & "      </table>" & vbCrLf
        reply_string = reply_string & "    </td>" & vbCrLf
        reply_string = reply_string & "  </tr>" & vbCrLf
        reply_string = reply_string & "</table>"

        'Create and return the page.
        reply_string = Replace(Create_Standard_Page(data), _
            Replace_String, reply_string)
        Return reply_string

    End Function

    ''' <summary>
    ''' Builds the team page from one Get_Team call keyed by the player ID. Team fields come from
    ''' the first row, and every row is listed as a member. Zero rows means the player is in no
    ''' team.
    ''' </summary>
    Private Function My_Team(ByVal data As data_req) As String

        'Displays all the teammates and links that come with it.
        Dim reply_string As String, playerid As String
        Dim ds As New DataSet, ds2 As New DataSet, i As Integer, DB1 As New Dbase

        'Get the Team ID.
        playerid = Get_Post_Var("playerid", data.Cookie.value)
        ' CInt throws when the session holds no numeric playerid; an empty result is handled just
        ' below.
        ds2 = Data_Base.Get_Team(ServerID, CInt(playerid))

        'Is the player in a team.
        If ds2.Tables(0).Rows.Count = 0 Then
            'No team.
            reply_string = "<h1>My Team</h1><p>" & vbCrLf
            reply_string = reply_string & "You are not currently in a team.  You must <a href=" & Chr(34) & "/join_team" & Chr(34) & ">join</a> a team to read messages."
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, reply_string)
            Return reply_string
        End If

        Dim Team_name As String
        ' TeamName, TeamTag, TeamCaptain and TeamNotes are all read from row 0.
        Team_name = ds2.Tables(0).Rows(0).Item("TeamName")

        reply_string = "<h1>My Team - " & Html_Encode(Team_name) & "</h1>" & vbCrLf
        reply_string = reply_string & "<p><b>Team Profile</b> " & vbCrLf
        reply_string = reply_string & "<table width=100% border=0 cellspacing=0 cellpadding=0>" & vbCrLf
        reply_string = reply_string & "  <tr> " & vbCrLf
        reply_string = reply_string & "    <td width=100>Team Name:</td>" & vbCrLf
        reply_string = reply_string & "    <td>" & Html_Encode(Team_name) & "</td>" & vbCrLf
        reply_string = reply_string & "  </tr>" & vbCrLf
        reply_string = reply_string & "  <tr> " & vbCrLf
        reply_string = reply_string & "    <td width=100>Tag:</td>" & vbCrLf
        reply_string = reply_string & "    <td>" & Html_Encode(ds2.Tables(0).Rows(0).Item("TeamTag")) & "</td>" & vbCrLf
        reply_string = reply_string & "  </tr>" & vbCrLf
        reply_string = reply_string & "  <tr> " & vbCrLf
        reply_string = reply_string & "    <td width=100>Captian:</td>" & vbCrLf
        ' The captain's name is fetched by the ID in TeamCaptain through a separate Dbase
        ' instance.
        reply_string = reply_string & "    <td>" & DB1.Get_Player_Name_by_PlayerID(ServerID, CInt(ds2.Tables(0).Rows(0).Item("TeamCaptain"))) & "</td>" & vbCrLf
        reply_string = reply_string & "  </tr>" & vbCrLf
        reply_string = reply_string & "  <tr> " & vbCrLf
        reply_string = reply_string & "    <td width=100>Description:</td>" & vbCrLf
        reply_string = reply_string & "    <td>" & Html_Encode(ds2.Tables(0).Rows(0).Item("TeamNotes")) & "</td>" & vbCrLf
        reply_string = reply_string & "  </tr>" & vbCrLf
        reply_string = reply_string & "</table>" & vbCrLf
        reply_string = reply_string & "<p>" & vbCrLf
        reply_string = reply_string & "<table width=100% cellpadding=" & Chr(34) & "0" & Chr(34) & " cellspacing=" & Chr(34) & "0" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & ">" & vbCrLf
        reply_string = reply_string & "  <tr> " & vbCrLf
        reply_string = reply_string & "    <td valign=top width=100%> " & vbCrLf
        reply_string = reply_string & "      <p><b>Team Members</b> " & vbCrLf
        reply_string = reply_string & "      <table width=100% cellspacing=0 cellpadding=0 border=0>" & vbCrLf
        reply_string = reply_string & "        <tr> " & vbCrLf
        ' The member table's header cells are left empty.
        reply_string = reply_string & "          <td><b></b></td>" & vbCrLf
        reply_string = reply_string & "          <td><b></b></td>" & vbCrLf
        reply_string = reply_string & "        </tr>" & vbCrLf
        'Go through each member getting details.
        For i = 0 To ds2.Tables(0).Rows.Count - 1
            reply_string = reply_string & "        <tr> " & vbCrLf
            ' Each row's PlayerNick becomes a member line, so a team with three rows lists three
            ' names.
            reply_string = reply_string & "          <td>" & ds2.Tables(0).Rows(i).Item("PlayerNick") & "</td>" & vbCrLf
            reply_string = reply_string & "          <td>&nbsp;</td>" & vbCrLf
            reply_string = reply_string & "        </tr>" & vbCrLf
        Next
        reply_string = reply_string & "      </table>" & vbCrLf
        reply_string = reply_string & "    </td>" & vbCrLf
        reply_string = reply_string & "  </tr>" & vbCrLf
        reply_string = reply_string & "</table>"

        'Create and return the page.
        reply_string = Replace(Create_Standard_Page(data), _
            Replace_String, reply_string)
        Return reply_string

    End Function

    ''' <summary>
    ''' Creates a team with the logged-in player as captain. The name and tag must be non-empty, the
    ''' two passwords must match, and the name must be unused. A failure redisplays the form with
    ''' the first rule that failed. On success it adds the team, joins the creator to it, and sends
    ''' the Team_created and Team_captain messages before building the page.
    ''' </summary>
    Private Function New_Team(ByVal data As data_req) As String

        Dim svr_message As String, team_name As String, password_1 As String, password_2 As String, team_ID As String
        Dim player_id As String, team_tag As String, team_desc As String, reply_string As String, team_url As String

        'Validate the login.
        If Login_valid(data.Cookie).Equals("failed") Then
            svr_message = "<h1>Create a new team</h1>" & vbCrLf
            ' A "failed" login returns here, before any post field is read.
            svr_message = svr_message & "You must first join to create a team."
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, svr_message)
            Return reply_string
        End If

        'Accept the post data.
        team_name = Get_Post_Var("name", data.Post_var)
        ' The two passwords only need to match, so two empty passwords pass the check.
        password_1 = Get_Post_Var("passwd1", data.Post_var)
        password_2 = Get_Post_Var("passwd2", data.Post_var)
        'The captain is the logged in player.
        player_id = Get_Post_Var("playerid", data.Cookie.value)
        ' Tag is required, while description and url may be empty.
        team_tag = Get_Post_Var("tag", data.Post_var)
        team_desc = Get_Post_Var("description", data.Post_var)
        team_url = Get_Post_Var("url", data.Post_var)

        ' A non-empty ID here means the name is already taken.
        team_ID = Data_Base.Get_Team_ID(ServerID, team_name)

        'Create the new team.
        If team_name.Equals("") Or team_tag.Equals("") Or _
            Not password_1.Equals(password_2) Or _
            Not team_ID.Equals("") Then
            'Enter correct values first.
            svr_message = "<h1>Create a new team</h1>" & vbCrLf
            ' The ElseIf chain reports only the first failing rule, in the order name, tag,
            ' password, taken name.
            If team_name.Equals("") Then
                svr_message = svr_message & "You must enter a name."
            ElseIf team_tag.Equals("") Then
                svr_message = svr_message & "You must enter a tag."
            ElseIf Not password_1.Equals(password_2) Then
                svr_message = svr_message & "You must enter your password twice."
            ElseIf Not team_ID.Equals("") Then
                svr_message = svr_message & "The team name is already taken.  Choose a different name."
            End If
            svr_message = svr_message & "<form name=" & Chr(34) & "form1" & Chr(34) & " method=" & Chr(34) & "post" & Chr(34) & " action=" & Chr(34) & "/new_team" & Chr(34) & "><table width=" & Chr(34) & "100" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & ">"
            ' The hidden player_id is written into the form, but the captain is always taken from
            ' the cookie, not from this field.
            svr_message = svr_message & "<input type=" & Chr(34) & "hidden" & Chr(34) & " name=" & Chr(34) & "player_id" & Chr(34) & " value=" & Chr(34) & Html_Encode(player_id) & Chr(34) & ">" & vbCrLf
            ' Only the team name is refilled; tag, description, url and both passwords come back
            ' empty.
            svr_message = svr_message & "<tr><td>Team Name</td><td><input type=" & Chr(34) & "text" & Chr(34) & " name=" & Chr(34) & "name" & Chr(34) & " value=" & Chr(34) & Html_Encode(team_name) & Chr(34) & "></td></tr>"
            svr_message = svr_message & "<tr><td>Tag</td><td><input type=" & Chr(34) & "text" & Chr(34) & " name=" & Chr(34) & "tag" & Chr(34) & "></td></tr>"
            svr_message = svr_message & "<tr><td>Description</td><td><input type=" & Chr(34) & "text" & Chr(34) & " name=" & Chr(34) & "description" & Chr(34) & "></td></tr>"
            svr_message = svr_message & "<tr><td>URL</td><td><input type=" & Chr(34) & "text" & Chr(34) & " name=" & Chr(34) & "url" & Chr(34) & "></td></tr>"
            svr_message = svr_message & "<tr><td>Password</td><td><input type=" & Chr(34) & "password" & Chr(34) & " name=" & Chr(34) & "passwd1" & Chr(34) & "></td></tr>"
            svr_message = svr_message & "<tr><td>Confirm<br>Password</td><td><input type=" & Chr(34) & "password" & Chr(34) & " name=" & Chr(34) & "passwd2" & Chr(34) & "></td></tr>"
            svr_message = svr_message & "</tr></table><p><input type=" & Chr(34) & "submit" & Chr(34) & " name=" & Chr(34) & "Join" & Chr(34) & " value=" & Chr(34) & "Join" & Chr(34) & "></form>"
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, svr_message)
            Return reply_string
        Else
            'Add the team to the database.
            Data_Base.Add_Team(ServerID, team_name, password_1, team_url, player_id, team_desc, team_tag)
            ' The new team's ID is looked up by name and password after the insert, and then used
            ' for the join and for both messages.
            team_ID = Data_Base.Get_Team_ID_by_Name_and_Password(ServerID, team_name, password_1).ToString
            ' The creator is added as a member; Add_Team already recorded them as captain.
            Data_Base.Join_Team(ServerID, CInt(team_ID), CInt(player_id))
        End If

        'Send welcome message.
        Data_Base.Send_Message(ServerID, Translate_Message(message_ids.Team_created, CInt(team_ID), 0, CInt(player_id)), _
            CInt(team_ID), 0, 0, message_ids.Team_created, Now.AddMinutes(Response_required_time).ToString, message_ids.Team_created, _
            Translate_Message_Response(message_responses.No_Response_Needed, message_ids.Team_created, 0, 0, CInt(player_id)))

        'Send welcome message.
        Data_Base.Send_Message(ServerID, Translate_Message(message_ids.Team_captain, CInt(team_ID), 0, CInt(player_id)), _
            CInt(team_ID), 0, CInt(player_id), message_ids.Team_captain, Now.AddMinutes(Response_required_time).ToString, _
            message_ids.Team_captain, _
            Translate_Message_Response(message_responses.No_Response_Needed, message_ids.Team_captain, 0, 0, CInt(player_id)))

        'Create and return the page.
        svr_message = "<h1>Create a new team</h1>" & vbCrLf
        ' The Team_created and Team_captain messages have already been sent, both addressed with
        ' the new team ID and the creator's player ID.
        svr_message = svr_message & "Success!<p>You have created a new team.<p>" & vbCrLf
        svr_message = svr_message & "To join the new team, people will need to quote the password you set."
        reply_string = Replace(Create_Standard_Page(data), _
            Replace_String, svr_message)
        Return reply_string

    End Function

    ''' <summary>
    ''' Handles both the form and its submission. With no teamid posted, it shows a select of all
    ''' teams on the server. With a teamid, it compares the password and joins the player. A player
    ''' already in a team is turned away before either step.
    ''' </summary>
    Private Function Join_Team(ByVal data As data_req) As String

        'Displays the form for joining a team as well
        'as performing the process and confirming it.
        Dim team As String, password_1 As String, svr_message As String, i As Integer, DS As New DataSet, player_id As String
        Dim reply_string As String

        'Accept the post data of a logged in player.
        If Login_valid(data.Cookie).Equals("failed") Then
            ' A "failed" login returns here, before any post field is read.
            svr_message = "<h1>Join a Team</h1>" & vbCrLf
            svr_message = svr_message & "You must first join as a player to join a team."
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, svr_message)
            Return reply_string
        End If

        ' teamid is the option value chosen from the select built below, which is the TeamID of
        ' that team.
        team = Get_Post_Var("teamid", data.Post_var)
        password_1 = Get_Post_Var("passwd1", data.Post_var)
        'The player who joins is the logged in player.
        player_id = Get_Post_Var("playerid", data.Cookie.value)

        'Is player forgetting to leave one team before joining another.
        If Not Data_Base.Get_Team_Name(ServerID, player_id).Equals("") Then
            ' A non-empty team name from Get_Team_Name means the player is already in a team.
            svr_message = "<h1>Join a Team</h1>" & vbCrLf
            svr_message = svr_message & "You are already playing in a team.  You cannot play in more than one team for each game."
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, svr_message)
            Return reply_string
        End If

        svr_message = "<h1>Join a Team</h1>" & vbCrLf
        svr_message = svr_message & "Select the team and enter the password to join." & vbCrLf
        ' An empty teamid shows the form; a submitted one skips to the password check.
        If team.Equals("") Then
            If team.Equals("") Then
                svr_message = svr_message & "You must select the name of the team."
            End If
            svr_message = svr_message & "<form name=" & Chr(34) & "form1" & Chr(34) & " method=" & Chr(34) & "post" & Chr(34) & " action=" & Chr(34) & "/join_team" & Chr(34) & "><table width=" & Chr(34) & "100" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & ">"
            ' player_id is written into the form, but the join uses the player ID from the cookie.
            svr_message = svr_message & "<input type=" & Chr(34) & "hidden" & Chr(34) & " name=" & Chr(34) & "player_id" & Chr(34) & " value=" & Chr(34) & player_id & Chr(34) & ">" & vbCrLf
            svr_message = svr_message & "<tr><td>Team Name</td><td>"
            DS = Data_Base.Get_Teams_for_Server(ServerID)
            svr_message = svr_message & "  <select name=" & Chr(34) & "teamid" & Chr(34) & ">" & vbCrLf
            For i = 0 To DS.Tables(0).Rows.Count - 1
                ' Each option's value is the TeamID and its label is the encoded TeamName.
                svr_message = svr_message & "    <option value=" & Chr(34) & DS.Tables(0).Rows(i).Item("TeamID").ToString & Chr(34) & ">" & Html_Encode(DS.Tables(0).Rows(i).Item("TeamName")) & "</option>" & vbCrLf
            Next
            svr_message = svr_message & "  </td></select>"
            svr_message = svr_message & "<tr><td>Password</td><td><input type=" & Chr(34) & "password" & Chr(34) & " name=" & Chr(34) & "passwd1" & Chr(34) & "></td></tr>"
            svr_message = svr_message & "</tr></table><p><input type=" & Chr(34) & "submit" & Chr(34) & " name=" & Chr(34) & "Join" & Chr(34) & " value=" & Chr(34) & "Join" & Chr(34) & "></form>"
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, svr_message)
            Return reply_string
        End If

        'Its a team and password submitting form so process it.
        'Join the team.
        If Data_Base.Get_Team_Password(ServerID, CInt(team)).Equals(password_1) Then
            ' The stored password must equal the posted one exactly; on a mismatch, nothing is
            ' joined.
            Data_Base.Join_Team(ServerID, CInt(team), CInt(player_id))
        Else
            'Password is wrong.
            svr_message = "<h1>Join a Team</h1>" & vbCrLf
            ' A wrong password returns before any message is sent.
            svr_message = svr_message & "You entered an incorrect password.  Please try again"
            'Create and return the page.
            reply_string = Replace(Create_Standard_Page(data), _
                Replace_String, svr_message)
            Return reply_string
        End If

        'Notify team captian.
        Data_Base.Send_Message(ServerID, Translate_Message(message_ids.Team_add, CInt(team), 0, CInt(player_id)), _
            CInt(team), 0, CInt(player_id), message_ids.Team_add, Now.AddMinutes(Response_required_time).ToString, _
            message_ids.Team_add, _
            Translate_Message_Response(message_responses.No_Response_Needed, message_ids.Team_add, 0, 0, CInt(player_id)))

        'Create and return the page.
        svr_message = "<h1>Join a Team</h1>" & vbCrLf
        ' The Team_add message, naming the new player, has already been sent to the team.
        svr_message = svr_message & "Success!<p>You have joined a team.<p>" & vbCrLf
        svr_message = svr_message & "Happy gaming."
        reply_string = Replace(Create_Standard_Page(data), _
            Replace_String, svr_message)
        Return reply_string

    End Function

End Class
