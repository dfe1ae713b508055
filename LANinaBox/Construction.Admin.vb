' Admin-only page handlers of the Construction class. Each one checks that Login_valid on the
' request cookie returns "admin", builds an HTML body string, and puts it into the page from
' Create_Standard_Page by replacing Replace_String. Most handlers work in two steps: an empty post
' shows a form that posts back to the same action, and a filled post acts through Data_Base calls
' keyed by ServerID. Disputes run from Disputed_results, which lists them with a roundid form
' each, to Resolve_dispute, which first shows a score form and then settles the round.
' Change_theme and Restart rewrite shared server state: the theme directory, the file locations
' and the two time limits.
Imports DBClass
Imports clsEncryption

Partial Public Class Construction

	'=====================================================================================================================================

	Private Function Post_news(ByVal data As data_req) As String
		'Description: Post up a story of what is happening
		'Parameters: the entire post/get/cookie
		'Returns: a html file

		Dim body As String
		' Only the exact string "admin" from Login_valid lets the handler act; any other result
		' gives the error body, which is still wrapped in the standard page.
		If Login_valid(data.Cookie).Equals("admin") Then
			' An empty post body means the first visit, so the form is shown. Any post content at
			' all goes to the adding branch.
			If data.Post_var.Equals("") Then
				body = "<h1>Post News</h1>" & vbNewLine
				' The form posts back to /post_news, so a submission comes back into this method
				' with Post_var filled.
				body += "<form method=""post"" action=""/post_news"">" & vbNewLine
				body += "  <table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"">" & vbNewLine
				body += "    <tr> " & vbNewLine
				body += "      <td>Title</td>" & vbNewLine
				body += "      <td> " & vbNewLine
				body += "        <input type=""text"" name=""title"" size=""50"">" & vbNewLine
				body += "      </td>" & vbNewLine
				body += "    </tr>" & vbNewLine
				body += "    <tr> " & vbNewLine
				body += "      <td valign=""top"">Story</td>" & vbNewLine
				body += "      <td> " & vbNewLine
				body += "        <textarea name=""story"" cols=""50"" rows=""20""></textarea>" & vbNewLine
				body += "      </td>" & vbNewLine
				body += "    </tr>" & vbNewLine
				body += "    <tr>" & vbNewLine
				body += "      <td>&nbsp;</td>" & vbNewLine
				body += "      <td>" & vbNewLine
				body += "        <input type=""submit"" name=""Submit"" value=""Submit"">" & vbNewLine
				body += "      </td>" & vbNewLine
				body += "    </tr>" & vbNewLine
				body += "  </table>" & vbNewLine
				body += "</form>"
			Else
				Dim title, story As String
				' Title and story pass through HTMLify before storage. Edit_news later places
				' these stored values straight into its form fields.
				title = Get_Post_Var("title", data.Post_var)
				story = Get_Post_Var("story", data.Post_var)
				' Add_News returns True or False, and that choice picks the success or failure
				' text.
				If Data_Base.Add_News(ServerID, HTMLify(title), HTMLify(story)) Then
					'successful at adding news
					body = "<h1>Post News</h1>" & vbNewLine
					body += "The news item has been posted."
				Else
					body = "<h1>Post News</h1>" & vbNewLine
					body += "There was a problem in posting the news."
				End If
			End If
		Else
			body = "Error - admin only function."
		End If

		' Replace swaps every occurrence of Replace_String in the standard page for the body built
		' above.
		Return Replace(Create_Standard_Page(data), Replace_String, body)
	End Function

	'=========================================================================================

	Private Function Edit_news(ByVal data As data_req) As String
		'Description: Edits a news article
		'Parameters: Cookies and post/get variables from browser
		'Returns: a html file

		Dim set_of_articles As DataSet
		Dim body, title, story As String
		Dim news_id As Integer
		' newsid is read and converted before the login check. A value CType cannot turn into an
		' Integer makes the conversion throw.
		news_id = CType(Get_Post_Var("newsid", data.Post_var), Integer)
		title = Get_Post_Var("title", data.Post_var)
		story = Get_Post_Var("story", data.Post_var)

		' The article is fetched on every call, but only the form branch uses it, and that branch
		' reads only Rows(0).
		set_of_articles = Data_Base.Get_News(ServerID, news_id)
		If Login_valid(data.Cookie).Equals("admin") Then
			' The form is shown only when both fields are empty. If either has text, the update
			' runs; for example title "x" with an empty story saves an empty story.
			If title.Equals("") And story.Equals("") Then
				body = "<h1>Edit News</h1>" & vbNewLine
				body += "<form method=""post"" action=""/edit_news"">" & vbNewLine
				' The hidden newsid carries the article id back to /edit_news, so the update
				' branch knows which row to change.
				body += "  <input type=""hidden"" name=""newsid"" value=""" & news_id.ToString & """>" & vbNewLine
				body += "  <table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"">" & vbNewLine
				body += "    <tr> " & vbNewLine
				body += "      <td>Title</td>" & vbNewLine
				body += "      <td> " & vbNewLine
				' The stored heading, already passed through HTMLify when it was saved, is placed
				' into the value attribute as it is.
				body += "        <input type=""text"" name=""title"" size=""50"" value=""" + set_of_articles.Tables(0).Rows(0).Item("NewsHeading") + """>" + vbNewLine
				body += "      </td>" & vbNewLine
				body += "    </tr>" & vbNewLine
				body += "    <tr> " & vbNewLine
				body += "      <td valign=""top"">Story</td>" & vbNewLine
				body += "      <td> " & vbNewLine
				' The stored body becomes the starting text of the textarea, so an unchanged
				' submit saves it again through HTMLify.
				body += "        <textarea name=""story"" cols=""50"" rows=""20"">" + set_of_articles.Tables(0).Rows(0).Item("NewsBody") + "</textarea>" + vbNewLine
				body += "      </td>" & vbNewLine
				body += "    </tr>" & vbNewLine
				body += "    <tr>" & vbNewLine
				body += "      <td>&nbsp;</td>" & vbNewLine
				body += "      <td>" & vbNewLine
				body += "        <input type=""submit"" name=""Submit"" value=""Submit"">" & vbNewLine
				body += "      </td>" & vbNewLine
				body += "    </tr>" & vbNewLine
				body += "  </table>" & vbNewLine
				body += "</form>"
			Else
				' Update_News returns a Boolean that picks which message is shown.
				If Data_Base.Update_News(ServerID, news_id, HTMLify(title), HTMLify(story)) Then
					body = "<h1>Edit News</h1>" & vbNewLine
					body += "The news item has been updated."
				Else
					body = "<h1>Edit News</h1>" & vbNewLine
					body += "There was a problem in updating the news."
				End If
			End If
		Else
			body = "Error - admin only function."
		End If

		Return Replace(Create_Standard_Page(data), Replace_String, body)
	End Function

	'========================================================================================

	Private Function Delete_news(ByVal data As data_req) As String
		'Description: deletes a news account
		'Parameters: the cookies and the variables from the browser
		'Returns: a page

		Dim body As String
		Dim news_id As Integer

		' Deletion happens at once for an admin, with no confirmation form; only newsid from the
		' post is used.
		news_id = CType(Get_Post_Var("newsid", data.Post_var), Integer)
		If Login_valid(data.Cookie).Equals("admin") Then
			' The success or failure message follows the Boolean from Delete_News.
			If Data_Base.Delete_News(ServerID, news_id) Then
				body = "<h1>Delete News</h1>" & vbNewLine
				body += "The news item has been deleted."
			Else
				body = "<h1>Delete News</h1>" & vbNewLine
				body += "Problem deleting the news."
			End If
		Else
			body = "Error - admin only function."
		End If

		Return Replace(Create_Standard_Page(data), Replace_String, body)
	End Function

	'============================================================================================

	Private Function Add_file(ByVal data As data_req) As String
		'Description: adds file details to the list of files that can be read during websend
		'Parameters:  Cookies and vars
		'Returns: new pagecontents

		Dim body As String
		If Login_valid(data.Cookie).Equals("admin") Then
			' An empty post shows the form. Its action "add_file" is relative, so it posts back to
			' this handler.
			If data.Post_var.Equals("") Then
				body = "<h1>Add file</h1><p>" & vbNewLine
				body += "<form name=""add_file"" method=""post"" action=""add_file"">" & vbNewLine
				body += "  <table width=""319"" border=""0"">" & vbNewLine
				body += "  <tr> " & vbNewLine
				body += "    <td width=""110"">File Name</td>" & vbNewLine
				body += "      <td width=""199""> " & vbNewLine
				body += "        <input type=""text"" name=""name"">" & vbNewLine
				body += "      </td>" & vbNewLine
				body += "  </tr>" & vbNewLine
				body += "  <tr> " & vbNewLine
				body += "    <td width=""110"">Description</td>" & vbNewLine
				body += "    <td width=""199"">" & vbNewLine
				body += "        <input type=""text"" name=""description"">" & vbNewLine
				body += "      </td>" & vbNewLine
				body += "  </tr>" & vbNewLine
				body += "  <tr>" & vbNewLine
				body += "    <td width=""110"">Location (URL)</td>" & vbNewLine
				body += "    <td width=""199"">" & vbNewLine
				body += "        <input type=""text"" name=""url"">" & vbNewLine
				body += "      </td>" & vbNewLine
				body += "  </tr>" & vbNewLine
				body += "</table>" & vbNewLine
				body += "  <p>" & vbNewLine
				body += "    <input type=""submit"" name=""Submit"" value=""Submit"">" & vbNewLine
				body += "  </p>" & vbNewLine
				body += "</form>"
			Else
				Dim name, description, url As String
				name = Get_Post_Var("name", data.Post_var)
				description = Get_Post_Var("description", data.Post_var)
				url = Get_Post_Var("url", data.Post_var)
				' The name is checked before the url, so when both are empty only the name message
				' appears. An empty description is allowed.
				If name.Equals("") Then
					body = "<h1>Add file</h1><p>" & vbNewLine
					body += "You need to name the file."
				ElseIf url.Equals("") Then
					body = "<h1>Add file</h1><p>" & vbNewLine
					body += "You need to point to a file."
				Else
					' The confirmation table below echoes the submitted values through
					' Encode_html, not values read back from the database.
					Data_Base.Add_Link(ServerID, name, description, url)
					body = "<h1>Add file</h1><p>" & vbNewLine
					body += "The file was added to the list<p>" & vbNewLine
					body += "  <table width=""319"" border=""0"">" & vbNewLine
					body += "  <tr> " & vbNewLine
					body += "    <td width=""110"">File Name</td>" & vbNewLine
					body += "      <td width=""199"">" & Encode_html(name) & "</td>" & vbNewLine
					body += "  </tr>" & vbNewLine
					body += "  <tr> " & vbNewLine
					body += "    <td width=""110"">Description</td>" & vbNewLine
					body += "      <td width=""199"">" & Encode_html(description) & "</td>" & vbNewLine
					body += "  </tr>" & vbNewLine
					body += "  <tr>" & vbNewLine
					body += "    <td width=""110"">Location (URL)</td>" & vbNewLine
					body += "      <td width=""199"">" & Encode_html(url) & "</td>" & vbNewLine
					body += "  </tr>" & vbNewLine
					body += "</table>"
				End If
			End If
		Else
			body = "Error - admin only function."
		End If
		Return Replace(Create_Standard_Page(data), Replace_String, body)
	End Function

	'=======================================================================================================================

	Private Function Restart(ByVal data As data_req) As String
		'Description: Restarts the server
		'Parameters: Post and GET
		'Answer: html

		Dim body As String

		If Login_valid(data.Cookie).Equals("admin") Then
			' Pre_cache_server runs first. The response and play time limits are then reloaded
			' from the database. Resolve_dispute later uses Response_required_time as a number of
			' minutes for message deadlines.
			Pre_cache_server()
			Response_required_time = CType(Data_Base.Get_Server_TTR(ServerID), Integer)
			Play_required_time = CType(Data_Base.Get_Server_TTP(ServerID), Integer)
			body = "Server restarted."
		Else
			body = "Error - admin only function."
		End If
		Return Replace(Create_Standard_Page(data), Replace_String, body)
	End Function

	'=======================================================================================================================

	Private Function Disputed_results(ByVal data As data_req) As String
		'Description: displays the items in the dispute
		'Parameters: Data
		'Answer: Podium

		Dim body, team1_name, team2_name As String
		Dim dispute_data As DataSet
		Dim index, team1, team2 As Integer
		If Login_valid(data.Cookie).Equals("admin") Then
			dispute_data = Data_Base.Get_Disputed_Results(ServerID)
			index = 0
			team2 = 0
			team1 = 0

			body = "<h1>Disputed results</h1><p>" & vbNewLine
			' Count - 1 equals -1 only when there are no rows. The loop below then runs zero
			' times, so only this message shows.
			If dispute_data.Tables(0).Rows.Count - 1 = -1 Then
				body += "There are currently no disputed results.<p>" & vbNewLine
			End If
			For index = 0 To dispute_data.Tables(0).Rows.Count - 1
				' Each dispute gets its own form named "dispute" plus the row index, and the
				' RESOLVE link submits it by that name. The form posts only roundid, so
				' Resolve_dispute gets no result1 or result2 and shows its score form.
				body += "<form name=""dispute" & index.ToString & """ method=""post"" action=""resolve_disputes"">" & vbNewLine
				body += "  <input type=""hidden"" name=""roundid"" value=""" & dispute_data.Tables(0).Rows(index).Item("RoundID").ToString & """>" & vbNewLine
				body += "</form>" & vbNewLine

				' team1 is the challenger and team2 the defender, so each line reads challenger v. defender.
				team1 = dispute_data.Tables(0).Rows(index).Item("RoundChallenger")
				team2 = dispute_data.Tables(0).Rows(index).Item("RoundDefender")
				' Each row costs two extra database lookups to turn team ids into names, which are
				' then encoded for display.
				team1_name = Data_Base.Get_Team_Name_by_TeamID(ServerID, team1)
				team2_name = Data_Base.Get_Team_Name_by_TeamID(ServerID, team2)
				body += "<p>" & Encode_html(team1_name) & " v. " & Encode_html(team2_name) & " - "
				body += "<a href=""javascript:document.dispute" & index.ToString & ".submit()"">RESOLVE</a></p>"
			Next
		Else
			body = "Error - admin only function."
		End If

		' Assigning to the function name sets the value this function returns, the same as Return.
		Disputed_results = Replace(Create_Standard_Page(data), Replace_String, body)
	End Function

	'=======================================================================================================================

	Private Function Resolve_dispute(ByVal data As data_req) As String
		'Description: resolves a dispute
		'Parameters: the post data and the cookies
		'Answer: PODIUM

		Dim body As String
		If Login_valid(data.Cookie).Equals("admin") Then
			' An empty post means no dispute was chosen, for example when the page is opened
			' directly rather than through a RESOLVE link.
			If data.Post_var.Equals("") Then
				body = "<h1>Disputed results</h1><p>" & vbNewLine
				body += "<p>You must first select a dispute to resolve.</p>" & vbNewLine
			Else
				Dim result1, result2, roundid, resolved As String
				result1 = Get_Post_Var("result1", data.Post_var)
				result2 = Get_Post_Var("result2", data.Post_var)
				roundid = Get_Post_Var("roundid", data.Post_var)
				resolved = Get_Post_Var("resolved", data.Post_var)
				If roundid.Equals("") Then
					body = "<h1>Disputed results</h1><p>" & vbNewLine
					body += "<p>You must first select a dispute to resolve.</p>" & vbNewLine
				Else
					' If either score is missing the score form is shown. A post from
					' Disputed_results carries only roundid, for example roundid=7, so it lands
					' here.
					If result1.Equals("") Or result2.Equals("") Then
						'they haven't put in any entries yet - display the disputed entries
						body = "<h1>Disputed results</h1><p>" & vbNewLine
						Dim dispute_data As New DataSet
						dispute_data = Data_Base.Get_Disputed_Results(ServerID)
						Dim index, team1, team2, team1_score, team2_score As Integer
						Dim team1_name, team2_name As String
						index = -1
						team1 = 0
						team2 = 0
						team1_score = 0
						team2_score = 0
						' If no row matches roundid, as for a round that is already resolved, there is
						' nothing to resolve. If several rows match, the last one wins.
						For row As Integer = 0 To dispute_data.Tables(0).Rows.Count - 1
							If dispute_data.Tables(0).Rows(row).Item("RoundID").ToString = roundid Then
								index = row
							End If
						Next
						' When no row matches, the method returns early with the heading and a
						' notice instead of indexing row -1.
						If index = -1 Then Return Replace(Create_Standard_Page(data), Replace_String, body & "<p>There is no such dispute to resolve.</p>" & vbNewLine)
						team1 = dispute_data.Tables(0).Rows(index).Item("RoundChallenger")
						team2 = dispute_data.Tables(0).Rows(index).Item("RoundDefender")
						' The form starts with the scores now recorded for the round, so an admin
						' can settle it without retyping the numbers.
						team1_score = dispute_data.Tables(0).Rows(index).Item("RoundChallengerScore")
						team2_score = dispute_data.Tables(0).Rows(index).Item("RoundDefenderScore")
						team1_name = Data_Base.Get_Team_Name_by_TeamID(ServerID, team1)
						team2_name = Data_Base.Get_Team_Name_by_TeamID(ServerID, team2)
						body += "<p>Resolving RoundID #" & Encode_html(roundid) & "</p>" & vbNewLine
						body += "<form method=""post"" action=""/resolve_disputes"">" & vbNewLine
						' The hidden resolved and roundid fields travel with the scores, so the
						' next post has result1, result2 and roundid and takes the settling
						' branch.
						body += "  <input type=""hidden"" name=""resolved"" value=""1"">" & vbNewLine
						body += "  <input type=""hidden"" name=""roundid"" value=""" & Encode_html(roundid) & """>" & vbNewLine
						body += "  <table width=""100"" border=""0"">" & vbNewLine
						body += "    <tr> " & vbNewLine
						body += "      <td>" & Encode_html(team1_name) & "</td>" & vbNewLine
						body += "      <td>" & vbNewLine
						body += "        <input type=""text"" name=""result1"" value=""" & team1_score.ToString & """>" & vbNewLine
						body += "      </td>" & vbNewLine
						body += "    </tr>" & vbNewLine
						body += "    <tr> " & vbNewLine
						body += "      <td>vs</td>" & vbNewLine
						body += "      <td>&nbsp;</td>" & vbNewLine
						body += "    </tr>" & vbNewLine
						body += "    <tr> " & vbNewLine
						body += "      <td>" & Encode_html(team2_name) & "</td>" & vbNewLine
						body += "      <td>" & vbNewLine
						body += "        <input type=""text"" name=""result2"" value=""" & team2_score.ToString & """>" & vbNewLine
						body += "      </td>" & vbNewLine
						body += "    </tr>" & vbNewLine
						body += "    <tr>" & vbNewLine
						body += "      <td>&nbsp;</td>" & vbNewLine
						body += "      <td>" & vbNewLine
						body += "        <input type=""submit"" name=""Submit"" value=""Settle"">" & vbNewLine
						body += "      </td>" & vbNewLine
						body += "    </tr>" & vbNewLine
						body += "  </table>" & vbNewLine
						body += "</form>"
					Else
						'they have put in entries - take what they are saying is correct
						Try
							' Int works as a numeric probe: on a non-numeric string it throws and
							' control jumps to the Catch. The Catch has a When filter, so it
							' handles the error only when a score fails IsNumeric. Other
							' exceptions, such as database errors, pass out of this method; for
							' example "abc" gives the number message.
							Int(result1)
							Int(result2)
							Dim dispute_data As New DataSet
							dispute_data = Data_Base.Get_Disputed_Results(ServerID)
							Dim index, team1, team2, team1_score, team2_score As Integer
							Dim team1_name, team2_name As String
							index = -1
							team1 = 0
							team2 = 0
							team1_score = 0
							team2_score = 0
							' This is the same lookup as the display branch, so it resolves to the
							' same row for the same roundid, and settles nothing when there is none.
							For row As Integer = 0 To dispute_data.Tables(0).Rows.Count - 1
								If dispute_data.Tables(0).Rows(row).Item("RoundID").ToString = roundid Then
									index = row
								End If
							Next
							' Settling with no matching row returns early, so nothing is accepted,
							' messaged or scored.
							If index = -1 Then Return Replace(Create_Standard_Page(data), Replace_String, "<h1>Disputed results</h1><p>" & vbNewLine & "<p>There is no such dispute to resolve.</p>" & vbNewLine)
							team1 = dispute_data.Tables(0).Rows(index).Item("RoundChallenger")
							team2 = dispute_data.Tables(0).Rows(index).Item("RoundDefender")
							' CType rounds fractional text to the nearest even integer: "3.7"
							' becomes 4 and "2.5" becomes 2. The raw strings still appear in the
							' messages and the page.
							team1_score = CType(result1, Integer)
							team2_score = CType(result2, Integer)
							team1_name = Data_Base.Get_Team_Name_by_TeamID(ServerID, team1)
							team2_name = Data_Base.Get_Team_Name_by_TeamID(ServerID, team2)

							' The round is accepted before the messages are sent and the points
							' given, using roundid converted to an Integer.
							Data_Base.Accept_Result(ServerID, CType(roundid, Integer))

							Dim messageid As String
							Dim outmessage, inmessage As String
							messageid = Data_Base.Get_Latest_MessageID(ServerID, Clsglobals.Message_Type.Result_sent, team1, team2)

							' One message text is built from Translate_Message plus the encoded
							' names and the raw scores, and both teams receive it.
							outmessage = Translate_Message(Clsglobals.Message_Type.Result_dispute_resolved, team2, team1, 0) & " " & Encode_html(team1_name) & " " & result1 & ", " & Encode_html(team2_name) & " " & result2
							inmessage = Translate_Message_Response(message_responses.No_Response_Needed, Clsglobals.Message_Type.Result_dispute_resolved, team2, team1, 0)
							' The two Send_Message calls swap the team order, so each team gets
							' its own copy. The deadline is the current time plus
							' Response_required_time minutes, sent as a string.
							Data_Base.Send_Message(ServerID, outmessage, team1, team2, 0, Clsglobals.Message_Type.Result_dispute_resolved, Now.AddMinutes(Response_required_time).ToString, Clsglobals.Message_Type.Result_dispute_resolved, inmessage)
							Data_Base.Send_Message(ServerID, outmessage, team2, team1, 0, Clsglobals.Message_Type.Result_dispute_resolved, Now.AddMinutes(Response_required_time).ToString, Clsglobals.Message_Type.Result_dispute_resolved, inmessage)

							'give the players the points
							If team1_score > team2_score Then
								Dim score As Integer
								score = CType(Data_Base.Get_Ranking_Score(ServerID, team1), Integer)
								Data_Base.Set_Team_RankingScore(ServerID, team1, score + 10)
							ElseIf team1_score < team2_score Then
								Dim score As Integer
								score = CType(Data_Base.Get_Ranking_Score(ServerID, team2), Integer)
								Data_Base.Set_Team_RankingScore(ServerID, team2, score + 10)
							ElseIf team1_score = team2_score Then
								'give them both 5 points
								Dim score As Integer
								' Each award reads the current ranking score and then writes back
								' the sum, two separate database calls per team.
								score = CType(Data_Base.Get_Ranking_Score(ServerID, team1), Integer)
								Data_Base.Set_Team_RankingScore(ServerID, team1, score + 5)
								Dim score2 As Integer
								score2 = CType(Data_Base.Get_Ranking_Score(ServerID, team2), Integer)
								Data_Base.Set_Team_RankingScore(ServerID, team2, score2 + 5)
							End If
							' After settling, both teams are set back to "Free".
							Data_Base.Change_Team_Status(team1, "Free")
							Data_Base.Change_Team_Status(team2, "Free")
							body = "<h1>Enter result</h1>" & vbNewLine
							body += "Result accepted."
							body = "<h1>Disputed results</h1><p>" & vbNewLine
							body += "<p>The dispute has been resolved. RoundID #" & Encode_html(roundid) & "</p>" & vbNewLine
							body += "<table width=""100"" border=""0"">" & vbNewLine
							body += "    <tr> " & vbNewLine
							body += "      <td>" & Encode_html(team1_name) & "</td>" & vbNewLine
							body += "      <td>" & result1 & "</td>" & vbNewLine
							body += "    </tr>" & vbNewLine
							body += "    <tr> " & vbNewLine
							body += "      <td>vs</td>" & vbNewLine
							body += "      <td>&nbsp;</td>" & vbNewLine
							body += "    </tr>" & vbNewLine
							body += "    <tr> " & vbNewLine
							body += "      <td>" & Encode_html(team2_name) & "</td>" & vbNewLine
							body += "      <td>" & result2 & "</td>" & vbNewLine
							body += "    </tr>" & vbNewLine
							body += "  </table>"
						Catch When Not IsNumeric(result1) Or Not IsNumeric(result2)
							'the result is not a number
							body = "<h1>Disputed results</h1><p>" & vbNewLine
							body += "The result must be a number.  Go back and enter a number."
						End Try
					End If
				End If
			End If
		Else
			body = "Error - admin only function."
		End If
		Return Replace(Create_Standard_Page(data), Replace_String, body)
	End Function

	'=======================================================================================================================

	Private Function Encode_html(ByVal text As String) As String
		'Description: encodes plain text for display inside html
		'Parameters: the text
		'Answer: the encoded text

		If text Is Nothing Then
			' Nothing becomes an empty string, so callers can pass missing database names without
			' checking them first.
			Return ""
		End If
		' "&" is replaced first so the entities added by the later replacements are not encoded
		' again. "<" becomes "&lt;" rather than "&amp;lt;".
		Return text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&#39;")
	End Function

	'=======================================================================================================================

	Private Function Change_theme(ByVal data As data_req) As String
		'Description: changes the theme of the site
		'Parameters: output from browser
		'Answer: page contents

		Dim body, old_theme, new_theme As String
		If Login_valid(data.Cookie).Equals("admin") Then
			' An empty post lists the installed themes, and a post with themename switches to that
			' theme.
			If data.Post_var.Equals("") Then
				body += "<h1>Theme</h1>" & vbNewLine
				body += "<p>Select one of the installed themes.</p>" & vbNewLine
				' "." is the process's current working directory, so themes are looked up there.
				Dim rootDir As New IO.DirectoryInfo(".")
				Dim item As System.IO.FileSystemInfo
				Dim counter As Integer
				counter = 0
				For Each item In rootDir.GetFileSystemInfos
					' Attributes must equal Directory exactly, so an entry with any extra
					' attribute flag is not listed. The name must also end in ".theme".
					If item.Attributes = System.IO.FileAttributes.Directory And item.Extension.Equals(".theme") Then
						body += "<form name=""theme" & counter.ToString & """ method=""post"" action=""change_theme"">" & vbNewLine
						' item.Name includes the ".theme" extension and is posted as the theme
						' directory name, relative to the current directory.
						body += "  <input type=""hidden"" name=""themename"" value=""" & item.Name & """>" & vbNewLine
						body += "  <p>" & vbNewLine
						body += "    <a href=""javascript:document.theme" & counter.ToString & ".submit()"">" & item.Name & "</a></p>"
						body += "  </p>" & vbNewLine
						body += "</form>"
					End If
					' The counter advances for every entry, not only for themes, so form names can
					' skip numbers (theme0, theme3). They stay unique and still match their links.
					counter += 1
				Next
			Else
				Dim pointer As Integer
				' "themename=" is 10 characters, so pointer lands on the first character of the
				' value. For "themename=blue.theme&Submit=x", pointer is 10. The search for "&"
				' starts at the "name=" inside "themename=" (index 5) plus 10, which is 15. It
				' finds "&" at 20, so the length is 10 and the value is "blue.theme".
				pointer = data.Post_var.IndexOf("themename=") + 10
				new_theme = dePost(data.Post_var.Substring(pointer, data.Post_var.IndexOf("&", data.Post_var.IndexOf("name=") + 10) - pointer))
				body = "<h1>Theme</h1>" & vbNewLine
				If new_theme.Equals("") Then
					body += "You need to enter the theme directory."
				Else
					' The old directory is kept so the Catch can restore it.
					old_theme = Theme_directory
					' The new directory is set before Pre_cache_server so the cache reads the new
					' theme's files. If anything in the Try throws, the Catch puts back the old
					' directory and rebuilds all five file locations from it.
					Theme_directory = new_theme
					Try
						Style_Sheet_Location = Theme_directory & "\default.css"
						Rules_Location = Theme_directory & "\rules.htm"
						Information_Location = Theme_directory & "\information.htm"
						Page_Header_Location = Theme_directory & "\page_header.htm"
						Messages_Location = Theme_directory & "\messages.app.htm"
						Pre_cache_server()
						body += "Theme has been changed.<p>" & vbNewLine
						' The database is updated only after Pre_cache_server succeeds, so a theme
						' that fails to load is never stored.
						Data_Base.Set_Theme_Directory(ServerID, Theme_directory)
					Catch
						' This message is shown for any exception raised in the Try.
						body += "Error in changing theme - can not locate theme directory."
						Theme_directory = old_theme
						Style_Sheet_Location = Theme_directory & "\default.css"
						Rules_Location = Theme_directory & "\rules.htm"
						Information_Location = Theme_directory & "\information.htm"
						Page_Header_Location = Theme_directory & "\page_header.htm"
						Messages_Location = Theme_directory & "\messages.app.htm"
					End Try
				End If
			End If
		Else
			body = "Error - admin only function."
		End If
		Return Replace(Create_Standard_Page(data), Replace_String, body)
	End Function

	'=======================================================================================================================

End Class
