Imports System.Data.SqlClient


Partial Public Class Construction

    'The data_base needs to be global, or you need at least 1 instance of it in every function/sub

    'Minimum amount of time allowed for play, setting availability

#Region "New functions"

    'This is a replacement for the Sub Instigate_Server_Challenge in the Construction module
    'It can't be in that module as it requires strings carried by the session (userid and password)
    Private Function Challenge_Team(ByVal data As data_req) As String

        'Check that the player is logged in
        If Login_valid(data.Cookie).Equals("failed") Then

            ' Challenge_Team holds the body while each branch builds it. It is wrapped in the
            ' standard page only at the end, so every branch just sets it and falls through.
            Challenge_Team = "<h1>Challenge</h1>" & vbCrLf
            Challenge_Team = Challenge_Team & "You must login to issue a challenge."

        Else

            ' The player id is read from the cookie value with the same name=value reader used for
            ' the post. CInt on the next line throws if it is empty or not numeric, and nothing
            ' here catches that.
            Dim playerid As String = Get_Post_Var("playerid", data.Cookie.value)
            ' The team id comes back as a string, and an empty string means the player belongs to
            ' no team.
            Dim TeamID As String = Data_Base.Get_Team_ID_by_PlayerID(ServerID, CInt(playerid))
            Dim challengerteam As String
            Dim defenderteam As String
            Dim datetime As String
            Dim comment As String
            Dim server As String
            Dim password As String

            'Check that the player has a team id (they're a member)
            If TeamID.Equals("") Then

                Challenge_Team = "<h1>Challenge</h1>" & vbCrLf
                Challenge_Team = Challenge_Team & "You must be part of a team to issue a challenge."

            Else

                ' The challenger's name is used only for display on the form.
                challengerteam = Data_Base.Get_Team_Name_by_TeamID(ServerID, TeamID)

                'Get the teamid from the hidden variable
                Dim defenderid As String = Get_Post_Var("teamid", data.Post_var)
                ' The own-team test runs before the empty test. An empty defenderid cannot equal a
                ' non-empty TeamID, so it still reaches the check below.
                If TeamID.Equals(defenderid) Then

                    Challenge_Team = "<h1>Challenge</h1>" & vbCrLf
                    Challenge_Team = Challenge_Team & "You cannot issue a challenge to your own team."

                Else

                    If defenderid.Equals("") Then

                        Challenge_Team = "<h1>Challenge</h1>" & vbCrLf
                        Challenge_Team = Challenge_Team & "You didn't select a team to challenge.  Use the ladder to find an opponent."

                    Else

                        ' The defender's name is looked up with the id string exactly as it was
                        ' posted.
                        defenderteam = Data_Base.Get_Team_Name_by_TeamID(ServerID, defenderid)

                        'Get the other variables
                        datetime = Get_Post_Var("timedate", data.Post_var)
                        ' Only timedate and challengeserver are required. The client password and
                        ' the notes may be left empty.
                        server = Get_Post_Var("challengeserver", data.Post_var)
                        password = Get_Post_Var("clientpassword", data.Post_var)
                        comment = Get_Post_Var("bookingnotes", data.Post_var)

                        'Check required data is given
                        If datetime.Equals("") Or server.Equals("") Then

                            ' A post that has a teamid but no date or server lands here and gets
                            ' the challenge form. This covers the first request that names an
                            ' opponent as well as an incomplete submission.
                            Challenge_Team = "<h1>Challenge</h1><p>" & vbCrLf

                            ' Only one hint is shown. When both fields are empty, the missing date
                            ' takes precedence over the missing server.
                            If datetime.Equals("") Then

                                Challenge_Team = Challenge_Team & "<p>You must specify the time and date of the challenge.</p>" & vbCrLf
                            ElseIf server.Equals("") Then

                                Challenge_Team = Challenge_Team & "<p>You must specify the server for the challenge.</p>" & vbCrLf


                            End If

                            Challenge_Team = Challenge_Team & "<form name=""form1"" method=""post"" action=""/challenge_team"" >" & vbCrLf
                            Challenge_Team = Challenge_Team & "  <table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"">" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <tr> " & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td>Challenger</td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td><b>" & Html_Encode(challengerteam) & "</b></td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td></td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    </tr>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <tr> " & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td>Defender</td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td><b>" & Html_Encode(defenderteam) & "</b></td>" & vbCrLf
                            ' The hidden teamid carries the defender into the next submission, so
                            ' the form keeps the same target when it is posted again.
                            Challenge_Team = Challenge_Team & "       <input type=""hidden"" name=""teamid"" value=""" & Html_Encode(defenderid) & """>" & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td></td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    </tr>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <tr> " & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td>Challenge Date/Time</td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td> " & vbCrLf

                            'New date lists

                            Dim timenow As Date = Now()
                            ' The current minute is rounded up to a multiple of five. For example,
                            ' 42 becomes 45, 45 stays 45, and 58 becomes 60.
                            Dim timestart As Integer = timenow.Minute

                            Do While (Not ((timestart Mod 5) = 0))

                                timestart += 1

                            Loop

                            'Add minutes because the time is rounded up to the near 5 mins to set in case the user is working slow
                            'However, we want the real time at the end of the round to be consideredd
                            'So round up to nearest 5 min
                            timenow = timenow.AddMinutes(timestart - timenow.Minute + Response_required_time)

                            ' Eleven options follow, from 5 to 55 minutes after timenow. At 14:42
                            ' with Response_required_time 30, timenow is 15:15, so the options run
                            ' from 15:20 to 16:10. Each option's value equals its text, so this
                            ' 12-hour formatted string is what is posted as timedate and stored by
                            ' Data_Base.Challenge.
                            Challenge_Team = Challenge_Team & "  <select name=""timedate"">" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <option value=""" & Format(timenow.AddMinutes(5), "hh:mm tt d MMM yyyy") & """>" & _
                                Format(timenow.AddMinutes(5), "hh:mm tt d MMM yyyy") & "</option>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <option value=""" & Format(timenow.AddMinutes(10), "hh:mm tt d MMM yyyy") & """>" & _
                                Format(timenow.AddMinutes(10), "hh:mm tt d MMM yyyy") & "</option>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <option value=""" & Format(timenow.AddMinutes(15), "hh:mm tt d MMM yyyy") & """>" & _
                                Format(timenow.AddMinutes(15), "hh:mm tt d MMM yyyy") & "</option>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <option value=""" & Format(timenow.AddMinutes(20), "hh:mm tt d MMM yyyy") & """>" & _
                                Format(timenow.AddMinutes(20), "hh:mm tt d MMM yyyy") & "</option>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <option value=""" & Format(timenow.AddMinutes(25), "hh:mm tt d MMM yyyy") & """>" & _
                                Format(timenow.AddMinutes(25), "hh:mm tt d MMM yyyy") & "</option>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <option value=""" & Format(timenow.AddMinutes(30), "hh:mm tt d MMM yyyy") & """>" & _
                                Format(timenow.AddMinutes(30), "hh:mm tt d MMM yyyy") & "</option>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <option value=""" & Format(timenow.AddMinutes(35), "hh:mm tt d MMM yyyy") & """>" & _
                                Format(timenow.AddMinutes(35), "hh:mm tt d MMM yyyy") & "</option>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <option value=""" & Format(timenow.AddMinutes(40), "hh:mm tt d MMM yyyy") & """>" & _
                                Format(timenow.AddMinutes(40), "hh:mm tt d MMM yyyy") & "</option>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <option value=""" & Format(timenow.AddMinutes(45), "hh:mm tt d MMM yyyy") & """>" & _
                                Format(timenow.AddMinutes(45), "hh:mm tt d MMM yyyy") & "</option>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <option value=""" & Format(timenow.AddMinutes(50), "hh:mm tt d MMM yyyy") & """>" & _
                                Format(timenow.AddMinutes(50), "hh:mm tt d MMM yyyy") & "</option>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <option value=""" & Format(timenow.AddMinutes(55), "hh:mm tt d MMM yyyy") & """>" & _
                                Format(timenow.AddMinutes(55), "hh:mm tt d MMM yyyy") & "</option>" & vbCrLf
                            Challenge_Team = Challenge_Team & "  </select>"
                            Challenge_Team = Challenge_Team & "      </td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td>All games run on Official Time, which is displayed on the left of this page.</td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    </tr>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <tr> " & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td>Server</td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td> " & vbCrLf
                            ' The inputs below have no value attribute, so after a redisplay the
                            ' server, password and notes must be typed again.
                            Challenge_Team = Challenge_Team & "        <input type=""text"" name=""challengeserver"">" & vbCrLf
                            Challenge_Team = Challenge_Team & "      </td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td>It is the responsibility of the challenging team to provide the server.  " & _
                                                              "If the game supports LAN browsing, enter a server name, otherwise enter an IP address.</td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    </tr>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <tr> " & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td>Client password</td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "        <input type=""text"" name=""clientpassword"">" & vbCrLf
                            Challenge_Team = Challenge_Team & "      </td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td>Enter the password used to join the game.  If no password is required, leave it blank.</td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    </tr>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <tr> " & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td>Notes (map, server settings, etc)</td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td> " & vbCrLf
                            Challenge_Team = Challenge_Team & "        <input type=""text"" name=""bookingnotes"">" & vbCrLf
                            Challenge_Team = Challenge_Team & "      </td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "      <td></td>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    </tr>" & vbCrLf
                            Challenge_Team = Challenge_Team & "  </table>" & vbCrLf
                            Challenge_Team = Challenge_Team & "  <p>" & vbCrLf
                            Challenge_Team = Challenge_Team & "    <input type=""submit"" name=""Submit"" value=""Submit"">" & vbCrLf
                            Challenge_Team = Challenge_Team & "  </p>" & vbCrLf
                            Challenge_Team = Challenge_Team & "</form>"

                        Else

                            'Check if the defender or challenger has a pending game
                            If (Data_Base.Get_Team_Status(ServerID, CInt(defenderid)).Equals("Game pending") Or _
                            Data_Base.Get_Team_Status(ServerID, CInt(TeamID)).Equals("Game pending")) Then

                                ' Only the exact status "Game pending" on either team blocks the
                                ' challenge. Any other status lets it go ahead.
                                Challenge_Team = "<h1>Challenge</h1><p>" & vbCrLf
                                Challenge_Team = Challenge_Team & "<p>One of the teams is not free for a challenge.  Go back and review the ladder again.</p>" & vbCrLf

                            Else

                                ' The challenge is stored first, and the two messages follow.
                                Data_Base.Challenge(ServerID, CInt(TeamID), CInt(defenderid), server, datetime, password, "", comment)

                                'Send message in response to challenge to the defender and the challenger
                                Data_Base.Send_Message(ServerID, Translate_Message(CodedMessage.challenged, CInt(defenderid), CInt(TeamID), 0), CInt(defenderid), CInt(TeamID), 0, CodedMessage.challenged, Now.AddMinutes(Response_required_time).ToString, CodedMessage.challenged, Translate_Message_Response(message_responses.No_Response_Needed, CodedMessage.challenged, CInt(defenderid), CInt(TeamID), 0))

                                ' The defender, above, gets a challenged (202) message and the
                                ' challenger gets challenge_issued (201). Both need no response,
                                ' and both have a deadline of Response_required_time minutes from
                                ' now.
                                Data_Base.Send_Message(ServerID, Translate_Message(CodedMessage.challenge_issued, CInt(TeamID), CInt(defenderid), 0), CInt(TeamID), CInt(defenderid), 0, CodedMessage.challenge_issued, Now.AddMinutes(Response_required_time).ToString, CodedMessage.challenge_issued, Translate_Message_Response(message_responses.No_Response_Needed, CodedMessage.challenge_issued, CInt(defenderid), CInt(TeamID), 0))

                                Challenge_Team = "<h1>Challenge</h1>" & vbCrLf
                                Challenge_Team = Challenge_Team & "Challenge issued."


                            End If

                        End If
                    End If
                End If
            End If
        End If

        ' The body replaces Replace_String in the standard page built for this request.
        Challenge_Team = Replace(Create_Standard_Page(data), Replace_String, Challenge_Team)

        Return Challenge_Team

    End Function

#End Region

#Region "Main_Pages"

    'Accepts a challenge
    Private Function Accept_Challenge(ByVal data As data_req) As String

        'Check that the player is logged in
        If Login_valid(data.Cookie).Equals("failed") Then

            ' Only a login result of "failed" ends up here.
            Accept_Challenge = "<h1>Challenge not accepted</h1>" & vbCrLf
            Accept_Challenge = Accept_Challenge & "You must first join as a player to join a team."

        Else

            ' Both team ids come from the post as strings and are converted with CInt further
            ' down.
            Dim roundchallenger As String = Get_Post_Var("roundchallenger", data.Post_var)
            Dim rounddefender As String = Get_Post_Var("rounddefender", data.Post_var)

            Dim Pending_Games As String
            Dim roundtime As DateTime
            ' Val gives 0 for a non-numeric cookie value instead of throwing. CInt on the same
            ' value at the Get_Challenge call below does throw.
            Dim playerteam As String = Data_Base.Get_Team_ID_by_PlayerID(ServerID, Val(Get_Post_Var("playerid", data.Cookie.value)))

            'Only the team that was challenged answers the challenge
            If roundchallenger.Equals("") Or rounddefender.Equals("") Or Not playerteam.Equals(rounddefender) Then

                ' Only a player on the defending team gets past this check. Empty team fields are
                ' refused too.
                Accept_Challenge = "<h1>Challenge not accepted</h1>" & vbCrLf
                Accept_Challenge = Accept_Challenge & "You must have a challenge to accept it."

            Else


                Dim dataset As New DataSet
                ' The challenge is looked up by player id, not by the posted team ids, and only
                ' the first row is read below.
                dataset = Data_Base.Get_Challenge(ServerID, CInt(Get_Post_Var("playerid", data.Cookie.value)))

                If dataset.Tables(0).Rows.Count = 0 Then

                    Accept_Challenge = "<h1>Challenge not accepted</h1><p>" & vbCrLf
                    Accept_Challenge = Accept_Challenge & "There is no challenge to accept.  Check if someone has already accepted this challenge or a default result has been entered."

                Else

                    ' RoundTime is parsed back from its string form. The acceptance deadline is
                    ' measured from it further down.
                    roundtime = CDate(dataset.Tables(0).Rows(0).Item("RoundTime").ToString)

                    'Check that the challenge still exists
                    Pending_Games = Data_Base.Get_Number_of_Pending_Games(ServerID, CInt(roundchallenger), CInt(rounddefender))
                    ' An empty count means no pending game. Because only values above 1 are
                    ' refused next, a count such as "0" goes on to the acceptance check.
                    If Pending_Games.Equals("") Then

                        Accept_Challenge = "<h1>Challenge accepted</h1>" & vbCrLf
                        Accept_Challenge = Accept_Challenge & "There is no challenge to accept.  Check that someone hasn't already accepted or declined this challenge or a default result has been entered."

                    ElseIf CDbl(Pending_Games) > 1 Then
                        'This should only happen in testing, but it can be handy

                        Accept_Challenge = "<h1>Challenge accepted</h1>" & vbCrLf
                        ' More than one pending game between the pair is refused with the same
                        ' text used when there is none.
                        Accept_Challenge = Accept_Challenge & "There is no challenge to accept.  Check that someone hasn't already accepted or declined this challenge or a default result has been entered."


                    Else

                        'Check that the first team hasn't already accepted the challenge
                        If Not Data_Base.Has_Pending_Game_Been_Accepted(ServerID, CInt(roundchallenger), CInt(rounddefender)) Then
                            ' This refusal is taken when the call returns False. Only a True
                            ' result lets the acceptance go ahead.
                            Accept_Challenge = "<h1>Challenge accepted</h1>" & vbCrLf
                            Accept_Challenge = Accept_Challenge & "The challenge has already been accepted."

                        Else

                            ' The id of the latest challenged message between the pair is
                            ' converted with CInt, so an empty result throws. The response below
                            ' answers that message with Accept and sends challenge_accepted. Its
                            ' deadline is RoundTime plus Play_required_time plus
                            ' Response_required_time: for example, 15:20 with 60 and 30 gives
                            ' 16:50. This method changes no team status itself.
                            Dim latest_messageID As String = Data_Base.Get_Latest_MessageID(ServerID, CodedMessage.challenged, CInt(roundchallenger), CInt(rounddefender))

                            'Send message_response to the defender & the challenger
                            Data_Base.Send_Message_Response(ServerID, CInt(latest_messageID), CodedMessage.challenged, Translate_Message_Response(message_responses.Accept, CodedMessage.challenged, CInt(rounddefender), CInt(roundchallenger), 0), CInt(roundchallenger), CInt(rounddefender), CodedMessage.challenge_accepted, Translate_Message(CodedMessage.challenge_accepted, CInt(rounddefender), CInt(roundchallenger), 0), Translate_Message_Response(message_responses.No_Response_Needed, CodedMessage.challenge_accepted, CInt(rounddefender), CInt(roundchallenger), 0), roundtime.AddMinutes(Play_required_time + Response_required_time).ToString)

                            Accept_Challenge = "<h1>Challenge accepted</h1><p>" & vbCrLf
                            Accept_Challenge = Accept_Challenge & "You have accepted the challenge."

                        End If
                    End If
                End If
            End If
        End If

        ' Accept_Challenge holds only the body at this point and is wrapped in the standard page
        ' here.
        Return Replace(Create_Standard_Page(data), Replace_String, Accept_Challenge)

    End Function

#End Region

#Region "Decline Challenge"

    ''' <summary>
    ''' Declines a pending challenge. The steps are: answer the challenged message, free both teams,
    ''' take 5 points from the defender, then close the round with Accept_Result.
    ''' </summary>
    Private Function Decline_Challenge(ByVal data As data_req) As String

        'Check that the player is logged in
        If Login_valid(data.Cookie).Equals("failed") Then

            Decline_Challenge = "<h1>Challenge declined</h1>" & vbCrLf
            Decline_Challenge = Decline_Challenge & "You are not logged in."

        Else

            Dim roundchallenger As String = Get_Post_Var("roundchallenger", data.Post_var)
            Dim rounddefender As String = Get_Post_Var("rounddefender", data.Post_var)

            Dim Defender_ranking_score As Integer
            Dim RoundID As String
            ' As in Accept_Challenge, Val turns a non-numeric cookie value into 0.
            Dim playerteam As String = Data_Base.Get_Team_ID_by_PlayerID(ServerID, Val(Get_Post_Var("playerid", data.Cookie.value)))

            'Only the team that was challenged answers the challenge
            If roundchallenger.Equals("") Or rounddefender.Equals("") Or Not playerteam.Equals(rounddefender) Then

                ' The same defender-only rule applies as for accepting a challenge.
                Decline_Challenge = "<h1>Challenge declined</h1>" & vbCrLf
                Decline_Challenge = Decline_Challenge & "You must have a challenge to decline it."

            Else

                'Check that the challenge still exists
                RoundID = Data_Base.Get_RoundID_For_Pending_Game(ServerID, CInt(roundchallenger), CInt(rounddefender))
                ' An empty RoundID means no pending game exists between the pair, for example
                ' because it was already declined.
                If RoundID.Equals("") Then

                    Decline_Challenge = "<h1>Challenge declined</h1>" & vbCrLf
                    Decline_Challenge = Decline_Challenge & "There is no challenge to decline.  Check that someone hasn't already declined this challenge or a default result has been entered."

                Else

                    ' The latest challenged message is answered with Decline, and a
                    ' challenge_declined message is sent with a deadline of Response_required_time
                    ' minutes from now.
                    Dim latest_messageID As String = Data_Base.Get_Latest_MessageID(ServerID, CodedMessage.challenged, CInt(roundchallenger), CInt(rounddefender))

                    'Send message_response to the defender
                    Data_Base.Send_Message_Response(ServerID, CInt(latest_messageID), CodedMessage.challenged, Translate_Message_Response(message_responses.Decline, CodedMessage.challenged, CInt(rounddefender), CInt(roundchallenger), 0), CInt(roundchallenger), CInt(rounddefender), CodedMessage.challenge_declined, Translate_Message(CodedMessage.challenge_declined, CInt(rounddefender), CInt(roundchallenger), 0), Translate_Message_Response(message_responses.No_Response_Needed, CodedMessage.challenge_declined, CInt(rounddefender), CInt(roundchallenger), 0), Now().AddMinutes(Response_required_time).ToString)

                    'Reset both teams to free
                    Data_Base.Change_Team_Status(CInt(roundchallenger), "Free")
                    ' Both teams are set back to "Free" whatever state they were in.
                    Data_Base.Change_Team_Status(CInt(rounddefender), "Free")

                    ' The defender pays 5 points for declining, so 40 becomes 35. There is no
                    ' lower bound, so 3 becomes -2.
                    Defender_ranking_score = CInt(Data_Base.Get_Ranking_Score(ServerID, CInt(rounddefender)))
                    Data_Base.Set_Team_RankingScore(ServerID, CInt(rounddefender), Defender_ranking_score - 5)

                    ' The round is closed with Accept_Result, the same call Resolve_dispute uses
                    ' to close a disputed round. It runs last, after the messages and the penalty.
                    Data_Base.Accept_Result(ServerID, CInt(RoundID))

                    ' This text replaces the body regardless of what the database calls above
                    ' returned.
                    Decline_Challenge = "<h1>Challenge declined</h1><p>" & vbCrLf
                    Decline_Challenge = Decline_Challenge & "You have rejected the challenge."

                End If
            End If
        End If

        ' The body is inserted into the standard page in the same way as in the other handlers.
        Return Replace(Create_Standard_Page(data), Replace_String, Decline_Challenge)

    End Function

#End Region

    'Enters a new result replacing any existing ones (use challenge as this is only for teams)
    Private Function Enter_Result(ByVal data As data_req) As String

        'Check that the player is logged in
        If Login_valid(data.Cookie).Equals("failed") Then

            ' A failed login gets the same text as a post from a team that is not part of the
            ' challenge.
            Enter_Result = "<h1>Enter result</h1>" & vbCrLf
            Enter_Result = Enter_Result & "You can only enter a result in response to a challenge."

        Else

            ' Both team ids come from hidden fields on the result form, or from whatever request
            ' first opened it.
            Dim roundchallenger As String = Get_Post_Var("roundchallenger", data.Post_var)
            Dim rounddefender As String = Get_Post_Var("rounddefender", data.Post_var)

            Dim Roundresult_challenger As String
            Dim Roundresult_defender As String
            ' Val gives 0 for a non-numeric cookie player id, so that player matches no team
            ' below.
            Dim playerteam As String = Data_Base.Get_Team_ID_by_PlayerID(ServerID, Val(Get_Post_Var("playerid", data.Cookie.value)))

            'Checking that the result fields are filled
            Roundresult_challenger = Get_Post_Var("roundchallengerscore", data.Post_var)
            ' The scores are read before the team check so the branch further down can decide
            ' between showing the form and saving the result.
            Roundresult_defender = Get_Post_Var("rounddefenderscore", data.Post_var)

            'Only the two teams of the challenge enter its result
            If roundchallenger.Equals("") Or rounddefender.Equals("") Or Not (playerteam.Equals(roundchallenger) Or playerteam.Equals(rounddefender)) Then

                ' Either team in the round may enter the result, unlike accepting or declining,
                ' which only the defender may do.
                Enter_Result = "<h1>Enter result</h1>" & vbCrLf
                Enter_Result = Enter_Result & "You can only enter a result in response to a challenge."

            Else

                ' If either score is empty, the form is shown again with both scores reset, even
                ' when the other score was filled in.
                If (Roundresult_challenger.Equals("") Or Roundresult_defender.Equals("")) Then

                    'Enabling to enter team names
                    Dim TeamNameChallenger As String = Data_Base.Get_Team_Name_by_TeamID(ServerID, roundchallenger)
                    Dim TeamNameDefender As String = Data_Base.Get_Team_Name_by_TeamID(ServerID, rounddefender)

                    Enter_Result = "<h1>Enter result</h1>" & vbCrLf
                    ' The hidden roundchallenger and rounddefender fields return the two team ids,
                    ' so the next post passes the same team check.
                    Enter_Result = Enter_Result & "<form name=""result"" method=""post"" action=""/enter_result"" >" & vbCrLf
                    Enter_Result = Enter_Result & "  <table width=""400"" border=""0"" cellspacing=""0"" cellpadding=""0"">" & vbCrLf
                    'Hiding challenger and defender on webform
                    Enter_Result = Enter_Result & "       <input type=""hidden"" name=""roundchallenger"" value=""" & Html_Encode(roundchallenger) & """>" & vbCrLf
                    Enter_Result = Enter_Result & "       <input type=""hidden"" name=""rounddefender"" value=""" & Html_Encode(rounddefender) & """>" & vbCrLf
                    Enter_Result = Enter_Result & "    <tr>" & vbCrLf
                    Enter_Result = Enter_Result & "      <td>" & Html_Encode(TeamNameChallenger) & "</td>" & vbCrLf
                    Enter_Result = Enter_Result & "      <td>" & vbCrLf
                    ' Both scores start at 0, so submitting the form unchanged posts 0 and 0.
                    Enter_Result = Enter_Result & "        <input type=""text"" name=""roundchallengerscore"" value=""0"">" & vbCrLf
                    Enter_Result = Enter_Result & "      </td>" & vbCrLf
                    Enter_Result = Enter_Result & "    </tr>" & vbCrLf
                    Enter_Result = Enter_Result & "    <tr>" & vbCrLf
                    Enter_Result = Enter_Result & "      <td>" & Html_Encode(TeamNameDefender) & "</td>" & vbCrLf
                    Enter_Result = Enter_Result & "      <td>" & vbCrLf
                    Enter_Result = Enter_Result & "        <input type=""text"" name=""rounddefenderscore"" value=""0"">" & vbCrLf
                    Enter_Result = Enter_Result & "      </td>" & vbCrLf
                    Enter_Result = Enter_Result & "    </tr>" & vbCrLf
                    Enter_Result = Enter_Result & "  </table>" & vbCrLf
                    Enter_Result = Enter_Result & "  <p> " & vbCrLf
                    Enter_Result = Enter_Result & "    <input type=""submit"" name=""Submit"" value=""Submit"">" & vbCrLf
                    Enter_Result = Enter_Result & "  </p>" & vbCrLf
                    Enter_Result = Enter_Result & "</form>"


                Else

                    'Check that the challenge still exists
                    Dim RoundID As String = Data_Base.Get_RoundID_For_Pending_Game(ServerID, CInt(roundchallenger), CInt(rounddefender))
                    ' An empty RoundID means the pair has no pending game left, for example
                    ' because a result was already entered.
                    If RoundID.Equals("") Then

                        Enter_Result = "<h1>Enter result</h1>" & vbCrLf
                        Enter_Result = Enter_Result & "There is no challenge without a result.  Check that someone hasn't already entered a result for this challenge or a default result has been entered."

                    Else

                        ' Int throws on non-numeric text, and the filtered Catch below handles
                        ' only that case. Other exceptions pass through. A decimal such as 3.7
                        ' passes this check and is rounded to 4 by CInt at storage.
                        Try
                            'Try to accept it as an integer for the entry into the DB
                            Int(Roundresult_challenger)
                            Int(Roundresult_defender)

                            ' The challenge_accepted message is looked up with the defender id
                            ' first. It is the message this result answers.
                            Dim latest_messageID As String = Data_Base.Get_Latest_MessageID(ServerID, CodedMessage.challenge_accepted, CInt(rounddefender), CInt(roundchallenger))

                            'Send message
                            Dim challenger As String = Data_Base.Get_Team_Name_by_TeamID(ServerID, roundchallenger)
                            Dim defender As String = Data_Base.Get_Team_Name_by_TeamID(ServerID, rounddefender)

                            ' The accepted message is answered with Accept and sent as type
                            ' result_entered. That type has the same number, 203, as
                            ' challenge_accepted.
                            Dim Response_Message As String = Translate_Message_Response(message_responses.Accept, CodedMessage.challenge_accepted, CInt(roundchallenger), CInt(rounddefender), 0)


                            Dim Result_Message As String = Translate_Message(CodedMessage.result, CInt(rounddefender), CInt(roundchallenger), 0)

                            ' The scores are appended as typed, after the encoded team names, so a
                            ' posted 3.7 appears as 3.7 in the message while 4 is stored.
                            Dim Result As String = Translate_Message_Response(message_responses.No_Response_Needed, CodedMessage.result, CInt(rounddefender), CInt(roundchallenger), 0) & _
                                                      "<br>" & Html_Encode(challenger) & " " & Roundresult_challenger & _
                                                      ", " & Html_Encode(defender) & " " & Roundresult_defender


                            'Send message_response to the defender & the challenger
                            Data_Base.Send_Message_Response(ServerID, CInt(latest_messageID), CodedMessage.result_entered, Response_Message, CInt(rounddefender), CInt(roundchallenger), CodedMessage.result, Result_Message, Result, Now.AddMinutes(Response_required_time).ToString)


                            ' The result is stored only after the messages are sent, using the
                            ' RoundID found for the pending game.
                            Data_Base.Enter_Result(ServerID, CInt(RoundID), CInt(Roundresult_challenger), CInt(Roundresult_defender))

                            Enter_Result = "<h1>Enter result</h1><p>" & vbCrLf
                            Enter_Result = Enter_Result & "Result has been entered. Wait for confirmation before you can challenge again."
                            ' The message deadline above uses Response_required_time, while this
                            ' notice reads the stored value again from Get_Server_TTR. They agree
                            ' after Restart, which loads one from the other.
                            Enter_Result = Enter_Result & "<p>If the result is not confirmed by " & Format(Now.AddMinutes(CDbl(Data_Base.Get_Server_TTR(ServerID))), "hh:mm tt d MMM yyyy") & ", it is automatically accepted and your team will be free to challenge again."


                        Catch exception As System.Exception When Not IsNumeric(Roundresult_challenger) Or Not IsNumeric(Roundresult_defender)


                            ' This runs only when the When filter finds a non-numeric score.
                            ' Nothing has been sent or stored at that point, because Int fails
                            ' before any database call.
                            Enter_Result = "<h1>Enter result</h1>" & vbCrLf
                            Enter_Result = Enter_Result & "The result must be a number.  Go back and enter a number."

                        End Try

                    End If

                End If

            End If

        End If

        ' Enter_Result holds the body at this point and is placed into the standard page.
        Return Replace(Create_Standard_Page(data), Replace_String, Enter_Result)

    End Function


End Class
