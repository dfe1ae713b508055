Imports DBClass

Partial Public Class Construction

    ''' <summary>
    ''' Only a session that Login_valid reports as "admin" can change settings or see the forms. All
    ''' changes are applied before the page is built, so the forms and the pause banner reflect this
    ''' request. The result goes into the content slot of the standard page.
    ''' </summary>
    Private Function Control(ByVal data As data_req) As String

        Dim Page As String

        Dim Pause_start As Integer
        Dim Pause As String
        Dim AdminPassword As String
        Dim Challenge_Time_required As String
        Dim Play_Time_required As String
        Dim AdminPassword_change As String
        Dim Challenge_Time_required_change As String
        Dim Play_Time_required_change As String

        ' The pause field is read by hand rather than through Get_Post_Var. IndexOf gives -1 when
        ' "pause=" is absent, so the start becomes 5. The value runs to the next "&". For example,
        ' in "pause=1&Submit=Pause" the start is 6 and the "&" is at 7, so the value is "1".
        Pause_start = data.Post_var.IndexOf("pause=") + 6
        ' A start of 5 can only come from a missing field (-1 + 6). In that case Pause stays
        ' empty, which means "no pause request".
        If Pause_start <> 5 Then
            Pause = data.Post_var.Substring(Pause_start, data.Post_var.IndexOf("&", Pause_start) - Pause_start)
        Else : Pause = ""
        End If

        If Login_valid(data.Cookie).Equals("admin") Then

            ' Each of the three settings forms posts its own hidden "_change" flag. Only the
            ' setting whose form was submitted has its flag equal to "true", so the other settings
            ' are left alone.
            Challenge_Time_required = Get_Post_Var("ttr1", data.Post_var)
            Challenge_Time_required_change = Get_Post_Var("ttr_change", data.Post_var)

            Play_Time_required = Get_Post_Var("ttp1", data.Post_var)
            Play_Time_required_change = Get_Post_Var("ttp_change", data.Post_var)

            AdminPassword = Get_Post_Var("adminpassword1", data.Post_var)
            AdminPassword_change = Get_Post_Var("adminpassword_change", data.Post_var)

            ' A time that is not a number is not saved, and the form shows the one kept.
            If Challenge_Time_required_change.Equals("true") And IsNumeric(Challenge_Time_required) Then
                ' The server's stored setting and the in-memory Response_required_time are updated
                ' together. IsNumeric also accepts values such as "2.5", which CInt turns into 2
                ' because it rounds halves to the even number.
                Data_Base.Set_Server_TTR(ServerID, CInt(Challenge_Time_required))
                Response_required_time = CInt(Challenge_Time_required)
            End If

            If Play_Time_required_change.Equals("true") And IsNumeric(Play_Time_required) Then
                ' As with the response time, both the stored setting and the in-memory
                ' Play_required_time are set from the same converted number.
                Data_Base.Set_Server_TTP(ServerID, CInt(Play_Time_required))
                Play_required_time = CInt(Play_Time_required)
            End If

            ' The password box is always rendered empty, so submitting it blank keeps the current
            ' password instead of clearing it.
            If AdminPassword_change.Equals("true") And (Not AdminPassword.Equals("")) Then
                Data_Base.Set_Server_Admin_Password(ServerID, AdminPassword)
            End If

            Page = "<table width=""400"" border=""0"" cellspacing=""0"" cellpadding=""0"">" & vbCrLf
            Page &= "  <tr> " & vbCrLf
            Page &= "    <td><h1>Game control</h1></td>" & vbCrLf
            Page &= "  </tr>" & vbCrLf
            Page &= "  <tr> " & vbCrLf
            Page &= "    <td> " & vbCrLf
            ' This works as a two-state toggle. With no request and games running, or after a "0"
            ' (start) request, the Pause form is shown. A "1" request, or games already paused,
            ' shows the Start form. Any other posted value falls to the error branch.
            If (Pause.Equals("") And Games_Pause_Status.Equals(False)) Or Pause.Equals("0") Then
                Page &= "<form name=""form1"" method=""post"" action=""control"" >" & vbCrLf
                Page &= "  <table width=""200"" border=""0"">" & vbCrLf
                Page &= "    <tr> " & vbCrLf
                Page &= "      <td>Pause games</td>" & vbCrLf
                Page &= "      <td>" & vbCrLf
                Page &= "        <input type=""hidden"" name=""pause"" value=""1"">" & vbCrLf
                Page &= "        <input type=""submit"" name=""Submit"" value=""Pause"">" & vbCrLf
                Page &= "      </td>" & vbCrLf
                Page &= "    </tr>" & vbCrLf
                Page &= "  </table>" & vbCrLf
                Page &= "  </form>"
                ' The shared flag is changed after the form is chosen. It is still before
                ' Create_Standard_Page runs at the return, so Game_Pause's banner on this same
                ' page matches the new state.
                If Pause.Equals("0") Then Games_Pause_Status = False
            Else
                If Pause.Equals("1") Or (Games_Pause_Status.Equals(True)) Then
                    Page &= "<form name=""form1"" method=""post"" action=""control"" >" & vbCrLf
                    Page &= "  <table width=""200"" border=""0"">" & vbCrLf
                    Page &= "    <tr> " & vbCrLf
                    Page &= "      <td>Restart the games</td>" & vbCrLf
                    Page &= "      <td>" & vbCrLf
                    Page &= "        <input type=""hidden"" name=""pause"" value=""0"">" & vbCrLf
                    Page &= "        <input type=""submit"" name=""Submit"" value=""Start"">" & vbCrLf
                    Page &= "      </td>" & vbCrLf
                    Page &= "    </tr>" & vbCrLf
                    Page &= "  </table>" & vbCrLf
                    Page &= "  </form>"
                    ' The flag is set to True on every pass through this branch, so reloading the
                    ' page while paused keeps games paused.
                    Games_Pause_Status = True
                Else
                    ' This assignment discards the table opening built above. The rows that follow
                    ' are still appended after the error text.
                    Page = "Error in control page."
                End If
            End If

            Page &= "    </td>" & vbCrLf
            Page &= "  </tr>" & vbCrLf
            Page &= "  <tr> " & vbCrLf
            Page &= "    <td><h1>Timetable</h1></td>" & vbCrLf
            Page &= "  </tr>" & vbCrLf
            Page &= "  <tr> " & vbCrLf
            Page &= "    <td>Time to respond to a message (in minutes):<br>" & vbCrLf
            Page &= "      <form name=""form2"" method=""post"" action=""control"" >" & vbCrLf
            Page &= "        <input type=""hidden"" name=""ttr_change"" value=""true"">" & vbCrLf
            ' The value is read back from the database after any save above, so the box shows what
            ' is stored now.
            Page &= "        <input type=""text"" name=""ttr1"" value=""" & Data_Base.Get_Server_TTR(ServerID) & """>" & vbCrLf
            Page &= "        <input type=""submit"" name=""Submit2"" value=""Save"">" & vbCrLf
            Page &= "      </form>" & vbCrLf
            Page &= "    </td>" & vbCrLf
            Page &= "  </tr>" & vbCrLf
            Page &= "  <tr> " & vbCrLf
            Page &= "    <td> " & vbCrLf
            Page &= "      <p>Time to respond to play game and enter a result (in minutes):<br>" & vbCrLf
            Page &= "      </p>" & vbCrLf
            Page &= "      <form name=""form3"" method=""post"" action=""control"" >" & vbCrLf
            Page &= "        <input type=""hidden"" name=""ttp_change"" value=""true"">" & vbCrLf
            Page &= "        <input type=""text"" name=""ttp1"" value=""" & Data_Base.Get_Server_TTP(ServerID) & """>" & vbCrLf
            Page &= "        <input type=""submit"" name=""Submit3"" value=""Save"">" & vbCrLf
            Page &= "      </form>" & vbCrLf
            Page &= "      <p>&nbsp; </p>" & vbCrLf
            Page &= "    </td>" & vbCrLf
            Page &= "  </tr>" & vbCrLf
            Page &= "  <tr> " & vbCrLf
            Page &= "    <td><h1>Admin password</h1></td>" & vbCrLf
            Page &= "  </tr>" & vbCrLf
            Page &= "  <tr>" & vbCrLf
            Page &= "    <td>" & vbCrLf
            Page &= "      <form name=""form4"" method=""post"" action=""control"" >" & vbCrLf
            Page &= "        <input type=""hidden"" name=""adminpassword_change"" value=""true"">" & vbCrLf
            ' The value is left empty so the current password is never written into the page.
            Page &= "        <input type=""password"" name=""adminpassword1"" value="""">" & vbCrLf
            Page &= "        <input type=""submit"" name=""Submit4"" value=""Save"">" & vbCrLf
            Page &= "      </form>" & vbCrLf
            Page &= "    </td>" & vbCrLf
            Page &= "  </tr>" & vbCrLf
            Page &= "</table>"
        Else : Page = "Error - admin only function."
        End If
        ' Create_Standard_Page returns a full page containing Replace_String where the content
        ' belongs. Replace swaps every occurrence of it for this page's markup.
        Return Replace(Create_Standard_Page(data), Replace_String, Page)
    End Function

    ''' <summary>
    ''' The text is fixed and needs no login. It is shown inside the standard page frame, like the
    ''' other pages.
    ''' </summary>
    Private Function About(ByVal data As data_req) As String

        Dim Page As String

        Page = "<h1>About LAN-in-a-Box</h1>" & vbCrLf
        Page &= "<p>Created by Alex and Sam 2002."
        Page &= "<p>For more information visit the LAN-in-a-Box website at http://www.lanbox-site.example"

        Return Replace(Create_Standard_Page(data), Replace_String, Page)

    End Function

    Private Function Test(ByVal data As data_req) As String
        'This is for testing purposes
    End Function

    ''' <summary>
    ''' Unlike the other pages, this one writes its own HTTP status line and headers rather than
    ''' using the standard page. The body is the XML declaration followed by Server_List.GetXml.
    ''' </summary>
    Private Function Server_list_XML(ByVal data As data_req) As String
        Dim Page As String

        Page = "HTTP/1.1 200 OK" & vbCrLf
        Page &= "Server: LAN-in-a-Box" & vbCrLf
        Page &= "Content-Type: text/xml; charset=utf-8" & vbCrLf
        ' The current time is converted to UTC and formatted, then the literal " GMT" is appended.
        ' Because Expires is set to the same instant as Date, the response is already expired when
        ' sent, so clients should fetch it again.
        Page &= "Date: " & Format(Now.ToUniversalTime, "ddd, dd MMM yyyy HH:mm:ss") & " GMT" & vbCrLf
        Page &= "Expires: " & Format(Now.ToUniversalTime, "ddd, dd MMM yyyy HH:mm:ss") & " GMT" & vbCrLf
        ' This empty line ends the header block; everything after it is the XML body.
        Page &= vbCrLf
        Page &= "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf
        Page &= Server_List.GetXml

        Return Page
    End Function

    ''' <summary>
    ''' This builds the same layout as the one-argument overload, with a cookie added. Any layout
    ''' change must be made in both overloads. Callers fill the content slot by replacing
    ''' Replace_String.
    ''' </summary>
    Private Function Create_Standard_Page(ByVal data As data_req, ByVal cookie_name As String, ByVal cookie_value As String) As String

        Dim Page As String

        ' The text from Create_cookie goes between Standard_Page_HTML_Header and the line break
        ' that the other overload writes directly after that header.
        Page = Standard_Page_HTML_Header & Create_cookie(cookie_name, cookie_value, "") & vbCrLf
        Page &= "<html>" & vbCrLf
        Page &= "<head>" & vbCrLf
        Page &= "<title>" & Site_Name & "</title>" & vbCrLf
        Page &= Standard_Style_Sheet & vbCrLf
        Page &= "</head>" & vbCrLf
        Page &= "<body>" & vbCrLf

        Page &= Standard_Menu_Javascript
        Page &= Standard_Page_Header
        ' Login_valid is called again for the admin test. Any result other than "user" or "admin",
        ' such as "failed", gets the logged-out menu.
        If Login_valid(data.Cookie).Equals("user") Then
            Page &= Standard_Menu_logged_in
        Else
            If Login_valid(data.Cookie).Equals("admin") Then
                Page &= Standard_Menu_logged_admin
            Else
                Page &= Standard_Menu_logged_out
            End If
        End If
        Page &= "<P>" & vbCrLf

        Page &= "<table width=""100%"" height=""200"" border=""0""><tr><td width=""100"" valign=""top"">" & vbCrLf

        ' The left column holds the login panel, the running clock script and the pause banner.
        ' The banner is empty unless games are paused.
        Page &= Login_pannel(data.Cookie)
        Page &= "<p>" & Server_Time()
        Page &= "<p>" & Game_Pause()

        Page &= "</td><td valign=""top"">"

        ' This placeholder is where callers insert page content via Replace. Because Replace swaps
        ' every match, the string must appear only once in the finished page.
        Page &= Replace_String & vbCrLf

        ' The debug block shows the raw cookie value and the incoming request text after it passes
        ' through HTMLify.
        If Debug_info_on_Page = True Then
            Page &= "<HR>" & data.Cookie.value & "<HR><P>"
            Page &= HTMLify(data.Incoming)
        End If

        Page &= "</td></tr></table>"

        Page &= "<table width=""100%"" border=""0"">" & vbCrLf
        Page &= "<tr><td valign=""top"">"

        Page &= "<p><center>" & Site_Name & "</center></p>" & vbCrLf

        ' Ticks are 100-nanosecond units, so dividing by 10,000,000 gives seconds. A difference of
        ' 2,500,000 ticks prints as 0.25.
        Page &= "<p><center>Page generated in " & ((Now.Ticks - Start_time) / 10000000).ToString & " seconds."
        Page &= "</td></tr></table>"

        Page &= "</body></html>" & vbCrLf

        Return Page

    End Function

    ''' <summary>
    ''' This is identical to the cookie overload except that no cookie is written after the header.
    ''' </summary>
    Private Function Create_Standard_Page(ByVal data As data_req) As String

        Dim Page As String

        Page = Standard_Page_HTML_Header & vbCrLf


        Page &= "<html>" & vbCrLf
        Page &= "<head>" & vbCrLf
        Page &= "<title>" & Site_Name & "</title>" & vbCrLf
        Page &= Standard_Style_Sheet & vbCrLf
        Page &= "</head>" & vbCrLf
        Page &= "<body>" & vbCrLf
        Page &= Standard_Menu_Javascript
        Page &= Standard_Page_Header
        If Login_valid(data.Cookie).Equals("user") Then
            Page &= Standard_Menu_logged_in
        Else
            If Login_valid(data.Cookie).Equals("admin") Then
                Page &= Standard_Menu_logged_admin
            Else
                Page &= Standard_Menu_logged_out
            End If
        End If
        Page &= "<P>" & vbCrLf

        Page &= "<table width=""100%"" height=""200"" border=""0""><tr><td width=""100"" valign=""top"">" & vbCrLf

        Page &= Login_pannel(data.Cookie)
        Page &= "<p>" & Server_Time()
        Page &= "<p>" & Game_Pause()

        Page &= "</td><td valign=""top"">"


        Page &= Replace_String & vbCrLf

        If Debug_info_on_Page = True Then
            Page &= "<HR>" & data.Cookie.value & "<HR><P>"
            Page &= HTMLify(data.Incoming)
        End If

        Page &= "</td></tr></table>"

        Page &= "<table width=""100%"" border=""0"">" & vbCrLf
        Page &= "<tr><td valign=""top"">"

        Page &= "<p><center>" & Site_Name & "</center></p>" & vbCrLf

        Page &= "<p><center>Page generated in " & ((Now.Ticks - Start_time) / 10000000).ToString & " seconds."
        Page &= "</td></tr></table>"

        Page &= "</body></html>" & vbCrLf

        Return Page

    End Function

    ''' <summary>
    ''' The table is built from literal rows; nothing is read from the database.
    ''' </summary>
    Private Function Current_Games() As String

        Dim Page As String

        Page = "<center><table width=""500"" border=""0"">" & vbCrLf
        Page &= "<tr><td><b>Recent results</b></td><td>&nbsp;</td><td><b>Upcoming Matches</b></td></tr>"
        Page &= "  <tr><td>=|XG|= def. |BMC| (20-2)</td><td>&nbsp;</td><td>[s6]- vs [FRAD] (07pm 1/6)</td></tr>"
        Page &= "  <tr><td>[AKiRA] def. -gL. (20-4)</td><td>&nbsp;</td><td>=]OSG[= vs [-Xder-] (09pm 1/6)</td></tr>"
        Page &= "  <tr><td>hh def. [AoD] (0-F)</td><td>&nbsp;</td><td>- coS | vs |:H20:| (10pm 1/6)</td></tr>"
        Page &= "  <tr><td>-FsC- def. Boy (20-11)</td><td>&nbsp;</td><td>=[XMi]= vs =MONSTER= (10pm 1/6)</td></tr>"
        Page &= "  <tr><td>[-PC-] def. MHD (20-2)</td><td>&nbsp;</td><td>Fa.| vs |R18| (06pm 2/6)</td></tr>"
        Page &= "</table></center>"

        Return Page

    End Function

    ''' <summary>
    ''' The server's elapsed time since Base_Time is sent once, as a number in the script. From then
    ''' on the browser advances it by one second per timer tick without contacting the server again.
    ''' </summary>
    Private Function Server_Time() As String

        ' The literal is converted to a Date. Its day and month are both 1, so the order of day
        ' and month in the conversion makes no difference.
        Dim Base_Time As Date = "10:00am 1/1/1970"
        Dim Server_Start_time As Date = Now
        ' DateDiff counts whole seconds and the product is milliseconds, the unit JavaScript's
        ' Date constructor takes. For example, 60 seconds after Base_Time gives time = 60000.
        Dim total_seconds As Long = DateDiff("s", Base_Time, Now) * 1000
        Dim Page As String

        Page = "<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf
        Page &= "<!--" & vbCrLf
        Page &= "  var time = " & total_seconds.ToString & ";" & vbCrLf
        Page &= "  var d = new Date(time);" & vbCrLf

        Page &= "  function gettimestr() {" & vbCrLf
        Page &= "    var mins = d.getMinutes();" & vbCrLf
        Page &= "    if (new String(mins).length < 2)" & vbCrLf
        Page &= "        mins = ""0"" + mins;" & vbCrLf

        Page &= "    var secs = d.getSeconds();" & vbCrLf
        Page &= "    if (new String(secs).length<2)" & vbCrLf
        Page &= "        secs = ""0"" + secs;" & vbCrLf

        Page &= "    var hrs = d.getHours();" & vbCrLf
        Page &= "    var a = ""am"";" & vbCrLf
        ' This converts to a 12-hour clock. Hour 0 shows as 12am, 12 as 12pm, and 13 as 1pm.
        Page &= "    if (hrs == 0)" & vbCrLf
        Page &= "        hrs += 12;" & vbCrLf
        Page &= "    else if (hrs >= 12){" & vbCrLf
        Page &= "        a = ""pm"";" & vbCrLf
        Page &= "        if (hrs > 12)" & vbCrLf
        Page &= "        hrs -= 12;" & vbCrLf
        Page &= "     }" & vbCrLf

        ' Some browsers' getYear counts years from 1900. A result of 102 becomes 2002, while a
        ' full year such as 2002 is left as it is.
        Page &= "    var year = d.getYear();" & vbCrLf
        Page &= "    if (year<1900)" & vbCrLf
        Page &= "        year += 1900;" & vbCrLf

        Page &= "    var str = hrs + "":"" + mins + "":"" + secs + a + "" "" + d.getDate() + ""/"" + (d.getMonth()+1) + ""/"" + year;" & vbCrLf
        Page &= "    return str;" & vbCrLf
        Page &= "  }" & vbCrLf

        ' There are two display paths: a SPAN updated through innerText, or a text input inside a
        ' form. updatetimer must test document.all the same way so it writes to the element that
        ' was actually created.
        Page &= "  if (document.all)" & vbCrLf
        Page &= "    document.write(""Official time: <B><SPAN ID=timer>"" + gettimestr() + ""</SPAN></B>"");" & vbCrLf
        Page &= "  else document.write(""<FORM NAME=timercontainer>Official time: <INPUT TYPE=TEXT size=10 NAME=timer VALUE='"" + gettimestr() + ""'></FORM>"");" & vbCrLf
        Page &= "" & vbCrLf

        Page &= "  function updatetimer()" & vbCrLf
        Page &= "  {" & vbCrLf
        ' Each tick adds exactly 1000 ms to the local copy and rebuilds the Date. It then
        ' schedules the next tick, which forms a chain of one-shot timers.
        Page &= "    time += 1000;" & vbCrLf
        Page &= "    d = new Date(time);" & vbCrLf
        Page &= "    if (document.all)" & vbCrLf
        Page &= "        document.all[""timer""].innerText = gettimestr();" & vbCrLf
        Page &= "    else document.timercontainer.timer.value = gettimestr();" & vbCrLf
        Page &= "    setTimeout(""updatetimer()"",1000);" & vbCrLf
        Page &= "  }" & vbCrLf
        Page &= "  setTimeout(""updatetimer()"",1000);" & vbCrLf
        Page &= "// -->" & vbCrLf
        Page &= "</SCRIPT>"

        Return Page

    End Function

    ''' <summary>
    ''' The banner reads the shared Games_Pause_Status that Control sets, and is empty while games
    ''' run.
    ''' </summary>
    Private Function Game_Pause() As String

        If Games_Pause_Status.Equals(True) Then
            Return "GAMES ARE CURRENTLY PAUSED - YOU CANNOT ISSUE ANY CHALLENGES!"
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Every visitor sees each item's heading and body in the order the database returns them.
    ''' Admins also get a post link and, per item, edit and delete links.
    ''' </summary>
    Private Function News(ByVal data As data_req) As String

        Dim News_Page As String
        Dim News_DataSet As DataSet
        Dim Counter As Integer

        Counter = 0

        News_Page = "<center><table width=""500"" border=""0"">" & vbCrLf

        If Login_valid(data.Cookie).Equals("admin") Then
            News_Page &= "[<a href=""post_news"">post</a>]"
        End If

        News_DataSet = Data_Base.Get_All_News(ServerID)

        For Counter = 0 To (News_DataSet.Tables(0).Rows.Count - 1)
            News_Page += "<tr><td><h1>" + News_DataSet.Tables(0).Rows(Counter).Item("NewsHeading") + "</h1></td></tr>"
            News_Page += "  <tr><td>" + News_DataSet.Tables(0).Rows(Counter).Item("NewsBody") + "</td></tr>"
            If Login_valid(data.Cookie).Equals("admin") Then
                ' Forms are named with the row counter, such as editnews0 and delnews0, so each
                ' javascript link submits its own form. The hidden newsid tells edit_news or
                ' delete_news which item is meant.
                News_Page &= "<form name=""editnews" & Counter.ToString & """ method=""post"" action=""edit_news"">" & vbCrLf
                News_Page &= "  <input type=""hidden"" name=""newsid"" value=""" & News_DataSet.Tables(0).Rows(Counter).Item("NewsID").ToString & """>" & vbCrLf
                News_Page &= "</form>" & vbCrLf
                News_Page &= "  <tr><td align=""right"">[<a href=""javascript:document.editnews" & Counter.ToString & ".submit()"">edit</a>]</td></tr>"
                News_Page &= "<form name=""delnews" & Counter.ToString & """ method=""post"" action=""delete_news"">" & vbCrLf
                News_Page &= "  <input type=""hidden"" name=""newsid"" value=""" & News_DataSet.Tables(0).Rows(Counter).Item("NewsID").ToString & """>" & vbCrLf
                News_Page &= "</form>" & vbCrLf
                News_Page &= "  <tr><td align=""right"">[<a href=""javascript:document.delnews" & Counter.ToString & ".submit()"">delete</a>]</td></tr>"
            End If
        Next

        News_Page &= "</table></center>"

        Return News_Page

    End Function

    ''' <summary>
    ''' A list with one server or none skips the block, so Page is never assigned and the function
    ''' returns Nothing. Only rows whose ServerStatus is "Running" become links.
    ''' </summary>
    Private Function Server_List_Table() As String

        Dim Page As String
        Dim Counter As Integer

        If Server_List.Tables("Servers").Rows.Count > 1 Then

            Page &= "<table width=""250"" border=""0"" cellspacing=""0"" cellpadding=""0"">" & vbCrLf

            For Counter = 0 To Server_List.Tables("Servers").Rows.Count - 1
                If Server_List.Tables("Servers").Rows(Counter).Item("ServerStatus") = "Running" Then
                    Page &= "  <tr> " & vbCrLf
                    ' Column 2 of the row becomes the port after Site_IP_Address in the URL, and
                    ' column 1 is the link text.
                    Page += "    <td><center><a href=""http://" + Site_IP_Address + ":" + Server_List.Tables("Servers").Rows(Counter).Item(2) + "/home"">" + Server_List.Tables("Servers").Rows(Counter).Item(1) + "</a></center></td>" + vbCrLf
                    Page &= "  </tr>" & vbCrLf
                End If

            Next

            Page &= "</table>" & vbCrLf

        End If

        Return Page

    End Function

    ''' <summary>
    ''' The local Data_Base hides the class member of the same name. Challenge links appear only for
    ''' a logged-in non-admin player while games are not paused. They are offered to at most two
    ''' Free teams ranked above the player's own team, and only if that team is itself Free.
    ''' </summary>
    Private Function Show_Ladder(ByVal number_of_positions As Integer, ByVal data As data_req) As String

        Dim Data_Base As New Dbase
        Dim Page As String
        Dim Challenge_Count As Integer
        Dim Start_Page As String
        Dim End_Page As String
        Dim PlayerID As String
        Dim Login As String
        Dim Current_Team_ID As String
        Dim Line_Item As String
        Dim Even_Row As Boolean
        Dim Page_Counter As Integer

        Page_Counter = 0
        Even_Row = False
        ' The player id is read from the cookie value with the same field parser used for posted
        ' forms. A missing id becomes "-1", which is compared against each row's TeamID text.
        PlayerID = Get_Post_Var("playerid", data.Cookie.value)
        Login = Login_valid(data.Cookie)

        Start_Page = "<center><table width=""500"" border=""0"" cellspacing=""0"" cellpadding=""0"">" & vbCrLf
        Start_Page &= "  <tr>" & vbCrLf
        Start_Page &= "    <td>Ranking</td>" & vbCrLf
        Start_Page &= "    <td>Team</td>" & vbCrLf
        Start_Page &= "    <td>Score</td>" & vbCrLf
        Start_Page &= "    <td>Status</td>" & vbCrLf
        Start_Page &= "  </tr>" & vbCrLf
        If PlayerID.Equals("") Then
            Current_Team_ID = "-1"
        Else
            Current_Team_ID = Data_Base.Get_Team_ID_by_PlayerID(ServerID, CInt(PlayerID))
        End If

        Dim Ladder_Data As DataSet
        Ladder_Data = Data_Base.Get_Ladder(ServerID)
        ' Rows are walked from last to first, so the player's own row is reached before the
        ' higher-ranked rows that may be challenged. The rank shown is the row index plus one, so
        ' index 0 is rank 1.
        For Page_Counter = Ladder_Data.Tables(0).Rows.Count - 1 To 0 Step -1
            ' Colours alternate from the bottom row upward. With five rows, rank 5 gets ladder_odd
            ' and rank 4 gets ladder_even.
            If Even_Row = True Then
                Line_Item = "  <tr class=""ladder_even"">" & vbCrLf
                Even_Row = False
            Else
                Line_Item = "  <tr class=""ladder_odd"">" & vbCrLf
                Even_Row = True
            End If
            Line_Item &= "    <td>" & (Page_Counter + 1).ToString & "</td>" & vbCrLf
            Line_Item &= "    <td>"
            ' Line_Item is passed in and returned with the team's hidden form in front of it and
            ' the link after it. The "</td>" then closes the cell.
            Line_Item = Team_Link(Ladder_Data.Tables(0).Rows(Page_Counter).Item("TeamName"), CInt(Ladder_Data.Tables(0).Rows(Page_Counter).Item("TeamID").ToString), Line_Item) & "</td>" & vbCrLf
            Line_Item &= "    <td>" & Ladder_Data.Tables(0).Rows(Page_Counter).Item("RankingTeamScore").ToString & "</td>" & vbCrLf
            If Ladder_Data.Tables(0).Rows(Page_Counter).Item("TeamStatus").Equals("Free") And (Not Login.Equals("failed")) And (Not Login.Equals("admin")) And (Not Games_Pause_Status = True) Then
                ' Reaching the player's own Free row sets the count to 1, which opens the
                ' challenge window for the rows above it.
                If Current_Team_ID = Ladder_Data.Tables(0).Rows(Page_Counter).Item("TeamID").ToString Then
                    Line_Item += "    <td>" + Ladder_Data.Tables(0).Rows(Page_Counter).Item("TeamStatus") + "</td>" + vbCrLf
                    Challenge_Count = 1
                Else
                    ' Counts 1 and 2 give links and each link adds one. For example, if ranks 7, 5
                    ' and 4 are Free above own rank 8, then 7 and 5 get links and 4 does not. Rows
                    ' that are not Free leave the count unchanged.
                    If (Challenge_Count > 0 And Challenge_Count < 3) Then
                        Line_Item &= "    <td>"
                        Line_Item &= "<form name=""challenge_team" & Page_Counter.ToString & """ method=""post"" action=""challenge_team"">" & vbCrLf
                        Line_Item &= "  <input type=""hidden"" name=""teamid"" value=""" & Ladder_Data.Tables(0).Rows(Page_Counter).Item("TeamID").ToString & """>" & vbCrLf
                        Line_Item &= "</form>" & vbCrLf
                        Line_Item &= "<p><a href=""javascript:document.challenge_team" & Page_Counter.ToString & ".submit()"">Challenge</a></p>"
                        Line_Item &= "</td>" & vbCrLf
                        Challenge_Count = Challenge_Count + 1
                    Else : Line_Item += "    <td>" + Ladder_Data.Tables(0).Rows(Page_Counter).Item("TeamStatus") + "</td>" + vbCrLf
                    End If
                End If
            Else : Line_Item += "    <td>" + Ladder_Data.Tables(0).Rows(Page_Counter).Item("TeamStatus") + "</td>" + vbCrLf
            End If

            Line_Item &= "  </tr>" & vbCrLf

            ' Only indices below number_of_positions are kept, which means the top ranks; 0 keeps
            ' every row. Prepending restores rank order despite the reverse loop. Hidden rows
            ' still take part in the challenge count.
            If (number_of_positions > 0 And Page_Counter < number_of_positions) Or number_of_positions = 0 Then
                End_Page = Line_Item & End_Page
            End If

        Next

        Page = Start_Page
        Page = Page & End_Page
        Page = Page & "</table></center>"

        Return Page

    End Function
    ''' <summary>
    ''' The tick count is added to the form name, so calls made at different ticks produce different
    ''' names even for the same team. SecurityElement.Escape turns characters such as &amp; and &lt;
    ''' into entities, so "A&amp;B" is written as "A&amp;amp;B".
    ''' </summary>
    Private Function Team_Link(ByVal TeamName As String, ByVal TeamID As Integer, Optional ByVal Append_String As String = "") As String

        Dim Form As String
        Dim Unique_Suffix As String

        Unique_Suffix = (Now.Ticks).ToString
        Form = "<form name=""show_team_details_" & TeamID.ToString & Unique_Suffix & """ method=""post"" action=""public_team"">" & vbCrLf
        Form &= "  <input type=""hidden"" name=""teamid"" value=""" & TeamID.ToString & """>" & vbCrLf
        Form &= "</form>" & vbCrLf
        Form &= Append_String
        Form &= "<a href=""javascript:document.show_team_details_" & TeamID.ToString & Unique_Suffix & ".submit()"">" & System.Security.SecurityElement.Escape(TeamName) & "</a>"

        Return Form

    End Function


    ''' <summary>
    ''' The local Data_Base hides the class member of the same name. A number_of_rows of 0 shows
    ''' every message; otherwise the loop still visits all rows but appends only the first
    ''' number_of_rows. The first shown row gets messages_odd.
    ''' </summary>
    Private Function Create_Messages_Table(ByVal TeamID As Integer, ByVal number_of_rows As Integer) As String

        Dim Data_Base As New Dbase
        Dim Page As String
        Dim Team_Messages As DataSet
        Dim Even_Row As Boolean
        Dim Rows_Shown As Integer
        Dim Page_Counter As Integer

        Page_Counter = 0
        Even_Row = False
        Rows_Shown = 0
        Page = "<table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"">" & vbCrLf
        Team_Messages = Data_Base.Get_All_Messages(TeamID)
        For Page_Counter = 0 To (Team_Messages.Tables(0).Rows.Count - 1)
            If Rows_Shown < number_of_rows Or number_of_rows = 0 Then
                If Even_Row = True Then
                    Page &= "  <tr class=""messages_even"">" & vbCrLf
                    Even_Row = False
                Else
                    Page &= "  <tr class=""messages_odd"">" & vbCrLf
                    Even_Row = True
                End If
                Page += "    <td>" + Team_Messages.Tables(0).Rows(Page_Counter).Item("MessageText").ToString + "</td>" + vbCrLf
                Page += "    <td>" + Team_Messages.Tables(0).Rows(Page_Counter).Item("MessageResponseText").ToString + "</td>" + vbCrLf
                Page &= "  </tr>" & vbCrLf
                Rows_Shown = Rows_Shown + 1
            End If
        Next
        Page = Page & "</table>"

        Return Page

    End Function

End Class
