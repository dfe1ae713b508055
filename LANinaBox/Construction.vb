' Builds the web pages of a team-ladder competition server and returns them as bytes. Response
' takes the raw request, has Parse_data turn it into a data_req, and passes it to one page builder
' chosen by the requested path; any path it does not list goes to Web_File. Most builders take the
' page shell from Create_Standard_Page and put their own HTML where the Replace_String marker
' sits. Theme and menu files are read once into string fields by Pre_cache_server, and
' Refresh_Server_Theme reads them again after the database gives a new theme directory. ServerID
' is passed to the database calls that fetch data for one competition.
Imports System
Imports System.IO
Imports DBClass
Imports System.XML
Imports System.Math
Partial Public Class Construction
    ' Use to enable or disable debug information being displayed at the bottom of pages
    Private Debug_info_on_Page As Boolean = False

    ''' <summary>
    ''' Used as the page title on the redirect page that Welcome returns when only one competition
    ''' is listed.
    ''' </summary>
    Public Site_Name As String = "Powered by LAN-in-a-Box!"
    ''' <summary>
    ''' ServerID is passed to most database lookups below, so it picks the competition whose teams,
    ''' files, challenges and theme are shown.
    ''' </summary>
    Public Site_IP_Address As String
    Public ServerID As Integer

    ' Directories for all web files
    Private Theme_directory As String = "default.theme"
    ''' <summary>
    ''' These initializers run in declaration order, so Theme_directory must stay declared above
    ''' them. They are evaluated once, so a new Theme_directory must rebuild them too.
    ''' </summary>
    Private Style_Sheet_Location As String = Theme_directory & "\default.css"
    Private Rules_Location As String = Theme_directory & "\rules.htm"
    Private Information_Location As String = Theme_directory & "\information.htm"
    Private Page_Header_Location As String = Theme_directory & "\page_header.htm"
    Private Messages_Location As String = Theme_directory & "\messages.app.htm"

    ''' <summary>
    ''' Refresh_Server_Theme never rebuilds the menu paths built from this, so the menu scripts
    ''' always come from this directory, whatever theme is chosen.
    ''' </summary>
    Private Core_directory As String = "core"

    Private Menu_Location As String = Core_directory & "\menu.js"
    Private Menu_Standard_Location As String = Core_directory & "\menu_standard.js"
    Private Menu_Standard_Logout_Location As String = Core_directory & "\menu_standard_logout.js"
    Private Menu_Standard_Admin_Location As String = Core_directory & "\menu_standard_admin.js"

    ' Create Standard Page Items here
    Private Standard_Page_HTML_Header As String
    ''' <summary>
    ''' These hold the text of the theme and menu files as read by Pre_cache_server, so each request
    ''' builds its page from memory and not from disk.
    ''' </summary>
    Private Standard_Style_Sheet As String
    Private Standard_Menu_not_logged_in As String
    Private Standard_Menu_logged_in As String
    Private Standard_Menu_logged_out As String
    Private Standard_Menu_logged_admin As String
    Private Standard_Page_Header As String
    Private Standard_Menu_Javascript As String
    Private Standard_Rules As String
    Private Standard_Information As String
    Private Standard_Messages As String


    ' Create global variables that are needed for all sub classes/threads here
    Private Games_Pause_Status As Boolean
    ''' <summary>
    ''' Set to the current time in ticks (100-nanosecond units) at the start of each Response call.
    ''' One field is shared by every request handled by this instance.
    ''' </summary>
    Private Start_time As Long
    ''' <summary>
    ''' Each page builder swaps every copy of this marker in the standard page for its own content,
    ''' so the page shell must contain it exactly as written.
    ''' </summary>
    Private Replace_String As String = "<real_page>[####]</real_page>"
    ''' <summary>
    ''' Filled by New from the database for the current ServerID and converted to Integer with CInt.
    ''' </summary>
    Public Response_required_time As Integer = 0
    Public Play_required_time As Integer = 0

    ' Objects
    Private Data_Base As New Dbase
    ''' <summary>
    ''' Both objects are given the same pass phrase in New, so text made by enCrypt can be read back
    ''' by deCrypt.
    ''' </summary>
    Private enCrypt As New clsEncryption.Crypto
    Private deCrypt As New clsEncryption.Crypto
    ' The cookie's pass phrase is made anew each time the program starts, and no one else holds it.
    Private Shared Cookie_Pass_Phrase As String = Guid.NewGuid().ToString()
    ' Logins by the random session that their cookie carries, for every competition.
    Private Shared Sessions As New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)

    ''' <summary>
    ''' Welcome reads the row count of its "Servers" table, so this must hold that table before the
    ''' root page is requested.
    ''' </summary>
    Public Server_List As DataSet

    ' Cache the site
    Private Sub Pre_cache_server()
        ' Built before the file reads and outside any Try, so a failure here ends the whole
        ' caching step.
        Standard_Page_HTML_Header = Create_header()

        ' Each theme file is read from the theme directory first. If that throws, the copy under
        ' web_root is read instead. If that also throws, the exception leaves Pre_cache_server,
        ' and Refresh_Server_Theme depends on that to fall back.
        Try
            Standard_Style_Sheet = Load_Text_File(Style_Sheet_Location)
        Catch
            Standard_Style_Sheet = Load_Text_File("web_root\default.css")
        End Try

        Try
            Standard_Page_Header = Load_Text_File(Page_Header_Location)
        Catch
            Standard_Page_Header = Load_Text_File("web_root\page_header.htm")
        End Try

        Try
            Standard_Rules = Load_Text_File(Rules_Location)
        Catch
            Standard_Rules = Load_Text_File("web_root\rules.htm")
        End Try

        Try
            Standard_Information = Load_Text_File(Information_Location)
        Catch
            Standard_Information = Load_Text_File("web_root\information.htm")
        End Try

        Try
            Standard_Messages = Load_Text_File(Messages_Location)
        Catch
            Standard_Messages = Load_Text_File("web_root\messages.app.htm")
        End Try


        ' The menu scripts have no web_root fallback, so an error reading any of them goes
        ' straight to the caller.
        Standard_Menu_Javascript = Load_Text_File(Menu_Location)

        Standard_Menu_logged_in = Load_Text_File(Menu_Standard_Location)

        Standard_Menu_logged_out = Load_Text_File(Menu_Standard_Logout_Location)

        Standard_Menu_logged_admin = Load_Text_File(Menu_Standard_Admin_Location)

    End Sub

    ''' <summary>
    ''' Gets the theme directory for ServerID from the database and rebuilds the five theme paths by
    ''' hand, because their field initializers ran only once when the object was made. It then fills
    ''' the cache again.
    ''' </summary>
    Public Sub Refresh_Server_Theme()
        Dim ThemeID As String = Data_Base.Get_Theme_Directory(ServerID)
        Dim Original_theme_directory As String = Theme_directory
        Theme_directory = ThemeID


        ' If caching with the new theme throws, the old directory and paths are put back and the
        ' cache is filled again from them. An error in that second pass is not caught, so it
        ' reaches the caller of Refresh_Server_Theme.
        Try
            Style_Sheet_Location = Theme_directory & "\default.css"
            Rules_Location = Theme_directory & "\rules.htm"
            Information_Location = Theme_directory & "\information.htm"
            Page_Header_Location = Theme_directory & "\page_header.htm"
            Messages_Location = Theme_directory & "\messages.app.htm"
            Pre_cache_server()
        Catch
            Theme_directory = Original_theme_directory

            Style_Sheet_Location = Theme_directory & "\default.css"
            Rules_Location = Theme_directory & "\rules.htm"
            Information_Location = Theme_directory & "\information.htm"
            Page_Header_Location = Theme_directory & "\page_header.htm"
            Messages_Location = Theme_directory & "\messages.app.htm"
            Pre_cache_server()
        End Try


    End Sub

    ''' <summary>
    ''' Fills the page cache first, then loads the two required times, then gives both crypto
    ''' objects the shared pass phrase. The times are read for whatever ServerID holds when the
    ''' constructor runs.
    ''' </summary>
    Public Sub New()
        Pre_cache_server()

        Response_required_time = CInt(Data_Base.Get_Server_TTR(ServerID))
        Play_required_time = CInt(Data_Base.Get_Server_TTP(ServerID))

        ' The pass phrase is Shared, so every instance in the process encrypts and decrypts with
        ' the same key text.
        enCrypt.PassPhrase = Cookie_Pass_Phrase
        deCrypt.PassPhrase = enCrypt.PassPhrase

    End Sub

    ' Function to re-direct the info to the correct page builder
    ' Request from client looks like
    ' GET /HTTP/1.1
    ' Host: 192.168.0.103:8000
    ' Referer: http://192.168.0.103:8000/
    '
    Public Function Response(ByVal incoming) As Byte()
        ' Stored so the time spent on this request can be measured later. A second request on the
        ' same instance overwrites it.
        Start_time = Now().Ticks
        ' The parameter is untyped, so CStr turns whatever was passed into the request text before
        ' it is parsed.
        Dim data As data_req = Parse_data(CStr(incoming))

        ' make data provided ready for process and display
        Select Case data.File
            ' Each case matches one path exactly. Builders return strings, which Encoding.ASCII
            ' turns into bytes; any character outside ASCII becomes '?'.
            Case "/"
                Return System.Text.Encoding.ASCII.GetBytes(Welcome(data))
            Case "/home"
                Return System.Text.Encoding.ASCII.GetBytes(Homepage(data))
            Case "/check_login"
                Return System.Text.Encoding.ASCII.GetBytes(Check_login(data))
            Case "/logout"
                Return System.Text.Encoding.ASCII.GetBytes(Logout(data))
            Case "/ladder"
                Return System.Text.Encoding.ASCII.GetBytes(Display_ladder(data))
            Case "/matches"
                Return System.Text.Encoding.ASCII.GetBytes(Display_matches(data))
            Case "/results"
                Return System.Text.Encoding.ASCII.GetBytes(Display_results(data))
            Case "/player"
                ' This path returns plain text without the standard page shell.
                Return System.Text.Encoding.ASCII.GetBytes("Display player")
            Case "/files"
                Return System.Text.Encoding.ASCII.GetBytes(Display_files(data))
            Case "/rules"
                Return System.Text.Encoding.ASCII.GetBytes(Display_rules(data))
            Case "/information"
                Return System.Text.Encoding.ASCII.GetBytes(Display_information(data))
            Case "/join"
                Return System.Text.Encoding.ASCII.GetBytes(Join(data))
            Case "/public_team"
                Return System.Text.Encoding.ASCII.GetBytes(Public_Team(data))
            Case "/new_team"
                Return System.Text.Encoding.ASCII.GetBytes(New_Team(data))
            Case "/join_team"
                Return System.Text.Encoding.ASCII.GetBytes(Join_Team(data))
            Case "/edit_profile"
                Return System.Text.Encoding.ASCII.GetBytes(Edit_Profile(data))
            Case "/current_challenge"
                Return System.Text.Encoding.ASCII.GetBytes(Current_Challenge(data))
            Case "/messages"
                Return System.Text.Encoding.ASCII.GetBytes(Display_messages(data))
            Case "/my_team"
                Return System.Text.Encoding.ASCII.GetBytes(My_Team(data))
            ' This file name is answered by Messages_App instead of being served from disk like
            ' other files.
            Case "/messages.app.htm"
                Return System.Text.Encoding.ASCII.GetBytes(Messages_App(data))
            Case "/challenge_team"
                Return System.Text.Encoding.ASCII.GetBytes(Challenge_Team(data))
            Case "/accept_challenge"
                Return System.Text.Encoding.ASCII.GetBytes(Accept_Challenge(data))
            Case "/decline_challenge"
                Return System.Text.Encoding.ASCII.GetBytes(Decline_Challenge(data))
            Case "/enter_result"
                Return System.Text.Encoding.ASCII.GetBytes(Enter_Result(data))
            Case "/accept_result"
                Return System.Text.Encoding.ASCII.GetBytes(Accept_Result(data))
            Case "/decline_result"
                Return System.Text.Encoding.ASCII.GetBytes(Decline_Result(data))
            Case "/player_home"
                Return System.Text.Encoding.ASCII.GetBytes(Player_home(data))
            Case "/post_news"
                Return System.Text.Encoding.ASCII.GetBytes(Post_news(data))
            Case "/edit_news"
                Return System.Text.Encoding.ASCII.GetBytes(Edit_news(data))
            Case "/delete_news"
                Return System.Text.Encoding.ASCII.GetBytes(Delete_news(data))
            Case "/resolve_disputes"
                Return System.Text.Encoding.ASCII.GetBytes(Resolve_dispute(data))
            Case "/disputed_results"
                Return System.Text.Encoding.ASCII.GetBytes(Disputed_results(data))
            Case "/restart"
                Return System.Text.Encoding.ASCII.GetBytes(Restart(data))
            Case "/add_file"
                Return System.Text.Encoding.ASCII.GetBytes(Add_file(data))
            Case "/change_theme"
                Return System.Text.Encoding.ASCII.GetBytes(Change_theme(data))
            Case "/control"
                Return System.Text.Encoding.ASCII.GetBytes(Control(data))
            Case "/test"
                Return System.Text.Encoding.ASCII.GetBytes(Test(data))
            Case "/get_server_list"
                Return System.Text.Encoding.ASCII.GetBytes(Server_list_XML(data))
            Case "/about"
                Return System.Text.Encoding.ASCII.GetBytes(About(data))
            Case Else
                ' Web_File already returns bytes, so only this branch skips the ASCII conversion.
                Return Web_File(data)
        End Select

    End Function

    ' Welcome page - has a list of competitions that you can choose from
    ' if only one competition hosted then direct them there
    Private Function Welcome(ByVal data As data_req) As String
        ' Shows a chooser page when more than one competition is listed. With zero or one row it
        ' returns a short page that sends the browser to /home.
        Dim html As String
        ' Example: with 3 rows in "Servers" the chooser page is built. With 1 row it goes to the
        ' Else branch and redirects.
        If Server_List.Tables("Servers").Rows.Count > 1 Then
            html = Create_header() & vbNewLine
            html = html & "<html>" & vbNewLine
            html = html & "<head>" & vbNewLine
            html = html & "<title>Powered by LAN-in-a-Box!</title>" & vbNewLine
            html = html & "<style type=""text/css"">" & vbNewLine
            html = html & "<!--" & vbNewLine
            html = html & ".normal_text {  font-family: Arial, Helvetica, sans-serif; font-size: medium; color: #666666}" & vbNewLine
            html = html & ".laninabox_footer {  font-family: Arial, Helvetica, sans-serif; font-size: x-small; font-style: italic}" & vbNewLine
            html = html & "-->" & vbNewLine
            html = html & "</style>" & vbNewLine
            html = html & "</head>" & vbNewLine
            html = html & "" & vbNewLine
            html = html & "<body bgcolor=""#FFFFFF"">" & vbNewLine
            html = html & "<table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"">" & vbNewLine
            html = html & "  <tr>" & vbNewLine
            html = html & "    <td>&nbsp;</td>" & vbNewLine
            html = html & "    <td width=""10"">&nbsp;</td>" & vbNewLine
            html = html & "    <td>" & vbNewLine
            html = html & "      <div align=""center"" class=""welcome_heading""><img src=""/images/logo_main.gif"" width=""350"" height=""65""></div>" & vbNewLine
            html = html & "    </td>" & vbNewLine
            html = html & "    <td width=""10"">&nbsp;</td>" & vbNewLine
            html = html & "    <td>&nbsp;</td>" & vbNewLine
            html = html & "  </tr>" & vbNewLine
            html = html & "  <tr>" & vbNewLine
            html = html & "    <td height=""2"">&nbsp;</td>" & vbNewLine
            html = html & "    <td height=""2"" bgcolor=""#CCCCCC"">&nbsp;</td>" & vbNewLine
            html = html & "    <td height=""2"" bgcolor=""#CCCCCC"">&nbsp;</td>" & vbNewLine
            html = html & "    <td height=""2"" bgcolor=""#CCCCCC"">&nbsp;</td>" & vbNewLine
            html = html & "    <td height=""2"">&nbsp;</td>" & vbNewLine
            html = html & "  </tr>" & vbNewLine
            html = html & "  <tr>" & vbNewLine
            html = html & "    <td background=""/images/brushed_metal.gif"">&nbsp;</td>" & vbNewLine
            html = html & "    <td width=""10"" bgcolor=""#666666"">&nbsp;</td>" & vbNewLine
            html = html & "    <td width=""400"">" & vbNewLine
            html = html & "      <div align=""center"" class=""normal_text"">" & vbNewLine
            html = html & "        <p>Please select from one of the following competitions</p>" & vbNewLine
            ' Server_List_Table supplies the list of competitions to choose from, placed inside
            ' the centred text block.
            html = html & "<p>" & Server_List_Table() & "</p><p>" & vbNewLine
            html = html & "      </div>" & vbNewLine
            html = html & "    </td>" & vbNewLine
            html = html & "    <td width=""10"" bgcolor=""#666666"">&nbsp;</td>" & vbNewLine
            html = html & "    <td background=""/images/brushed_metal.gif"">&nbsp;</td>" & vbNewLine
            html = html & "  </tr>" & vbNewLine
            html = html & "  <tr>" & vbNewLine
            html = html & "    <td height=""2"">&nbsp;</td>" & vbNewLine
            html = html & "    <td width=""10"" height=""2"" bgcolor=""#999999"">&nbsp;</td>" & vbNewLine
            html = html & "    <td height=""2"" bgcolor=""#999999"">&nbsp;</td>" & vbNewLine
            html = html & "    <td width=""10"" height=""2"" bgcolor=""#999999"">&nbsp;</td>" & vbNewLine
            html = html & "    <td height=""2"">&nbsp;</td>" & vbNewLine
            html = html & "  </tr>" & vbNewLine
            html = html & "  <tr>" & vbNewLine
            html = html & "    <td>&nbsp;</td>" & vbNewLine
            html = html & "    <td width=""10"">&nbsp;</td>" & vbNewLine
            html = html & "    <td>" & vbNewLine
            html = html & "      <div align=""center"" class=""laninabox_footer"">Powered by LAN-in-a-Box</div>" & vbNewLine
            html = html & "    </td>" & vbNewLine
            html = html & "    <td width=""10"">&nbsp;</td>" & vbNewLine
            html = html & "    <td>&nbsp;</td>" & vbNewLine
            html = html & "  </tr>" & vbNewLine
            html = html & "</table>" & vbNewLine
            html = html & "</body>" & vbNewLine
            html = html & "</html>" & vbNewLine
        Else
            ' A refresh meta tag with delay 0 makes the browser load /home at once, without
            ' showing this page.
            html = Create_header() & vbNewLine
            html = html & "<html>" & vbNewLine
            html = html & "<head>" & vbNewLine
            html = html & "<title>" & Site_Name & "</title>" & vbNewLine
            html = html & "<meta http-equiv=""refresh"" content=""0; Url=/home"">"
        End If

        Return html
    End Function

    ' Homepage will contain the latest news and top ladder (could show ladder changes ?????)
    Private Function Homepage(ByVal data As data_req) As String
        ' Show_Ladder is given 5 here, where Display_ladder gives 0. The news from News follows
        ' the ladder on the same page.
        Dim content As String = "<center><b>Top 5 ladder</b><br>" & Show_Ladder(5, data) & "</center><p>" & News(data)
        Return Replace(Create_Standard_Page(data), Replace_String, content)
    End Function

    ' Display rules
    Private Function Display_rules(ByVal data As data_req) As String
        ' The rules text is theme HTML, so it is inserted as-is and not passed through Html_Text.
        Dim Content As String = "<h1>Rules</h1><p>" & Standard_Rules
        Return Replace(Create_Standard_Page(data), Replace_String, Content)

    End Function

    ' Display standard information file
    Private Function Display_information(ByVal data As data_req) As String
        Dim Content As String = "<h1>Information</h1><p>" & Standard_Information
        Return Replace(Create_Standard_Page(data), Replace_String, Content)

    End Function

    ' Display names and ranks of all teams currently
    Private Function Display_ladder(ByVal data As data_req) As String
        Dim content As String = "<h1>Ladder</h1>" & vbNewLine
        ' Show_Ladder is given 0 here, where Homepage gives 5 for its top-5 view.
        content = content & Show_Ladder(0, data)
        Return Replace(Create_Standard_Page(data), Replace_String, content)

    End Function

    ' Display the current scheduled matches (challenges yet to be played)
    Private Function Display_matches(ByVal data As data_req) As String
        ' A second Dbase object handles the team-name lookups inside the loop while the challenge
        ' DataSet is still in use.
        Dim UpComing_challenges As DataSet = Data_Base.Get_Upcoming_Challenges(ServerID)
        Dim Data_Base2 As New Dbase
        Dim content As String = "<h1>Upcoming matches</h1>" & vbNewLine
        ' Only the first table of the DataSet is read. With no rows, a plain message replaces the
        ' table.
        If UpComing_challenges.Tables(0).Rows.Count > 0 Then
            content = content & "<table width=""290"" border=""0"">" & vbNewLine
            For i As Integer = 0 To UpComing_challenges.Tables(0).Rows.Count - 1
                content = content & "  <tr> " & vbNewLine
                ' Each row stores the challenger and defender as team IDs, which are turned to
                ' text, looked up as team names for ServerID and HTML-encoded before display.
                content = content & "    <td valign=""top""><b>" & Html_Text(Data_Base2.Get_Team_Name_by_TeamID(ServerID, UpComing_challenges.Tables(0).Rows(i)("RoundChallenger").ToString())) & "</b> vs. <b>" & Html_Text(Data_Base2.Get_Team_Name_by_TeamID(ServerID, UpComing_challenges.Tables(0).Rows(i)("RoundDefender").ToString())) & "</b></td>" & vbNewLine
                content = content & "  </tr>" & vbNewLine
            Next
            content = content & "</table>"
        Else
            content = content & "There are no upcoming challenges."
        End If


        Return Replace(Create_Standard_Page(data), Replace_String, content)

    End Function
    ''' <summary>
    ''' Returns the standard page with only a heading as its content.
    ''' </summary>
    Private Function Display_results(ByVal data As data_req) As String

        Return Replace(Create_Standard_Page(data), Replace_String, "<h1>Display results</h1>")

    End Function

    ' Display all files that have been on the web server
    Private Function Display_files(ByVal data As data_req) As String
        Dim files As New DataSet
        Dim rows As Integer = 0
        Dim content As String = "<h1>Files</h1>" & vbNewLine
        ' Replaces the empty DataSet made above with the files stored for ServerID.
        files = Data_Base.Get_Files(ServerID)

        ' Each file takes four table rows: name, description, download link and an empty spacer
        ' row.
        If files.Tables(0).Rows.Count > 0 Then
            content = content & "<table width=""290"" border=""0"">" & vbNewLine
            For rows = 0 To files.Tables(0).Rows.Count - 1
                content = content & "  <tr> " & vbNewLine
                content = content & "    <td width=""81"" valign=""top""><b>File</b></td>" & vbNewLine
                ' Html_Text accepts Object, so database fields, including DBNull ones, are passed
                ' straight in without a conversion.
                content = content & "    <td width=""199"" valign=""top""><b>" & Html_Text(files.Tables(0).Rows(rows)("LinkName")) & "</b></td>" & vbNewLine
                content = content & "  </tr>" & vbNewLine
                content = content & "  <tr> " & vbNewLine
                content = content & "    <td width=""81"" valign=""top""><b>Description</b></td>" & vbNewLine
                content = content & "    <td width=""199"" valign=""top"">" & Html_Text(files.Tables(0).Rows(rows)("LinkDescription")) & "</td>" & vbNewLine
                content = content & "  </tr>" & vbNewLine
                content = content & "  <tr> " & vbNewLine
                content = content & "    <td width=""81"" valign=""top""><b>Download</b></td>" & vbNewLine
                ' Html_Text turns a double quote into &quot;, so a stored URL containing one
                ' cannot end the href attribute early.
                content = content & "    <td width=""199"" valign=""top""><a href=""" & Html_Text(files.Tables(0).Rows(rows)("LinkURL")) & """>" & Html_Text(files.Tables(0).Rows(rows)("LinkURL")) & "</a></td>" & vbNewLine
                content = content & "  </tr>" & vbNewLine
                content = content & "  <tr> " & vbNewLine
                content = content & "    <td width=""81"" valign=""top"">&nbsp;</td>" & vbNewLine
                content = content & "    <td width=""199"" valign=""top"">&nbsp;</td>" & vbNewLine
                content = content & "  </tr>" & vbNewLine

            Next
            content = content & "</table>"
        Else
            content = content & "There are no files to download."
        End If

        Return Replace(Create_Standard_Page(data), Replace_String, content)

    End Function

    ''' <summary>
    ''' Builds a team page from the posted "teamid". Team details come by ID, and the member list
    ''' comes by the team's name. The "/public_team" path in Response calls Public_Team, not this
    ''' function.
    ''' </summary>
    Private Function Public_Team_old(ByVal data As data_req) As String
        Dim html As String

        Dim teamlist As New DataSet
        Dim teams As New DataSet
        Dim Data_Base_team As New Dbase
        Dim Data_Base_player As New Dbase
        ' An empty "teamid" means no team was chosen, and the page then only asks the user to
        ' click a team name.
        Dim teamid As String = Get_Post_Var("teamid", data.Post_var)
        If teamid.Equals("") Then
            html = "<h1>Team</h1><p>" & vbNewLine
            html = html & "You need to click on a team name to view them."
        Else
            ' CInt throws for text that is not a number, such as "abc". Rows(0) throws if no team
            ' has that ID, so a missing team ends the request with an exception.
            teams = Data_Base.Get_Team(CInt(teamid))
            Dim Team_Name As String = CStr(teams.Tables(0).Rows(0)("TeamName"))

            html = "<h1>Team - " & Html_Text(Team_Name) & "</h1>" & vbNewLine
            html = html & "<p>Team is currently ranked #.<br>" & vbNewLine
            html = html & "<p><b>Team Profile</b> " & vbNewLine
            html = html & "<table width=100% border=0 cellspacing=0 cellpadding=0>" & vbNewLine
            html = html & "  <tr> " & vbNewLine
            html = html & "    <td width=100>Team Name:</td>" & vbNewLine
            html = html & "    <td>" & Html_Text(Team_Name) & "</td>" & vbNewLine
            html = html & "  </tr>" & vbNewLine
            html = html & "  <tr> " & vbNewLine
            html = html & "    <td width=100>Tag:</td>" & vbNewLine
            html = html & "    <td>" & Html_Text(teams.Tables(0).Rows(0)("TeamTag")) & "</td>" & vbNewLine
            html = html & "  </tr>" & vbNewLine
            html = html & "  <tr> " & vbNewLine
            html = html & "    <td width=100>Captian:</td>" & vbNewLine
            ' The captain is stored as a player ID and is turned into a player name for ServerID
            ' before it is encoded.
            html = html & "    <td>" & Html_Text(Data_Base_team.Get_Player_Name_by_PlayerID(ServerID, CInt(teams.Tables(0).Rows(0)("TeamCaptain")))) & "</td>" & vbNewLine
            html = html & "  </tr>" & vbNewLine
            html = html & "  <tr> " & vbNewLine
            html = html & "    <td width=100>Description:</td>" & vbNewLine
            html = html & "    <td>" & Html_Text(teams.Tables(0).Rows(0)("TeamNotes")) & "</td>" & vbNewLine
            html = html & "  </tr>" & vbNewLine
            html = html & "</table>" & vbNewLine
            html = html & "<p>" & vbNewLine
            html = html & "<table width=100% cellpadding=""0"" cellspacing=""0"" border=""0"">" & vbNewLine
            html = html & "  <tr> " & vbNewLine
            html = html & "    <td valign=top width=100%> " & vbNewLine
            html = html & "      <p><b>Team Members</b> " & vbNewLine
            html = html & "      <table width=100% cellspacing=0 cellpadding=0 border=0>" & vbNewLine
            html = html & "        <tr> " & vbNewLine
            html = html & "          <td><b>Player Name</b></td>" & vbNewLine
            html = html & "          <td><b>Status</b></td>" & vbNewLine
            html = html & "        </tr>" & vbNewLine

            ' Members are looked up by Team_Name, so the name read from the team row must match
            ' the name the member table holds.
            teamlist = Data_Base_player.Get_Team_Members_Detailed(ServerID, Team_Name)
            For i As Integer = 0 To teamlist.Tables(0).Rows.Count - 1
                html = html & "        <tr> " & vbNewLine
                html = html & "          <td>" & Html_Text(teamlist.Tables(0).Rows(i)("PlayerNick")) & "</td>" & vbNewLine
                html = html & "          <td>&nbsp;</td>" & vbNewLine
                html = html & "        </tr>" & vbNewLine
            Next
            html = html & "      </table>" & vbNewLine
            html = html & "    </td>" & vbNewLine
            html = html & "  </tr>" & vbNewLine
            html = html & "</table>"
        End If

        ' Here the whole generated block, heading included, becomes the content placed in the
        ' standard page.
        Return Replace(Create_Standard_Page(data), Replace_String, html)
    End Function

    ' Encode stored text for display inside HTML
    Private Function Html_Text(ByVal value As Object) As String
        ' DBNull.Value is not Nothing, but its ToString returns an empty string, so null database
        ' fields also render as empty text. Example: "Tom & <Jerry>" becomes "Tom &amp;
        ' &lt;Jerry&gt;".
        If value Is Nothing Then Return ""
        Return System.Net.WebUtility.HtmlEncode(value.ToString())
    End Function

End Class
