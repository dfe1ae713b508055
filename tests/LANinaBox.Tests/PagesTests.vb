Imports System.Text.RegularExpressions
Imports Xunit
Imports LAN_in_a_Box

' One competition (ID 1, one player a team) with its pages joined as the start joins them, asked
' with raw requests as Web_server hands them on.
Public Class Competition
    ''' <summary>
    ''' The one Construction that answers every Ask of this object. Requests go straight to its
    ''' Response, so no socket is opened.
    ''' </summary>
    Private ReadOnly Pages As Construction

    ''' <summary>
    ''' Each test builds its own Competition, so each starts from a new LIAB.mdb that holds only the
    ''' competition added here.
    ''' </summary>
    Public Sub New()
        Use_New_Database()
        ' Registers the competition through Main's add command, the same path a command line
        ' takes, so its rows are made as in a real start.
        Start.Main({"add", "1", "Quake", "8000", "1"})
        Dim Server_List As DataSet = Start.Get_Server_List()
        ' Rows(0) is the only competition, because the database was new.
        Pages = Start.Create_Pages(Server_List, Server_List.Tables("Servers").Rows(0))
    End Sub

    ' The page for a GET, or for a POST when there is a body; Cookie is what Login gave.
    Public Function Ask(ByVal Path As String, Optional ByVal Body As String = Nothing, Optional ByVal Cookie As String = "") As String
        ' The Host header names port 8000, the port given to add. No Content-Length is sent, so
        ' the body is marked only by its place after the blank line.
        Dim Request As String = If(Body Is Nothing, "GET ", "POST ") & Path & " HTTP/1.1" & vbCrLf & "Host: localhost:8000" & vbCrLf
        ' An empty Cookie sends no Cookie header at all, which is how the tests act as a visitor
        ' who is not logged in.
        If Cookie <> "" Then Request &= "Cookie: " & Cookie & vbCrLf
        ' When Body is Nothing, the concatenation adds nothing after the blank line, so a GET ends
        ' in two CRLFs. The response bytes are read as ASCII, which is enough for the markup
        ' checks and for the GIF signature checked in ProfileAndTheOtherPages.
        Return Text.Encoding.ASCII.GetString(Pages.Response(Request & vbCrLf & Body))
    End Function

    ' Logs in through /check_login and gives the cookie to send back.
    Public Function Login(ByVal Name As String, ByVal Password As String) As String
        ' Keeps only the name=value part of the login cookie and drops the attributes after the
        ' semicolon. When the response sets no such cookie, the empty group value comes back, and
        ' Ask then sends no Cookie header.
        Return Regex.Match(Ask("/check_login", "name=" & Name & "&passwd=" & Password), "Set-Cookie: (login=[^;]*);").Groups(1).Value
    End Function

    ' A new player, logged in.
    Public Function Player(ByVal Name As String) As String
        ' The cookie that /join sets is dropped. Login then opens a session of its own with the
        ' shared password pw.
        Ask("/join", "name=" & Name & "&passwd1=pw&passwd2=pw&icq=&url=")
        Return Login(Name, "pw")
    End Function

    ' Alice's team Red (ID 1, 10 points) and Bob's team Blue (ID 2) on the ladder.
    Public Alice, Bob, Admin As String
    ''' <summary>
    ''' Order matters here. Both players must be logged in before /new_team, and Alice's team is
    ''' made first, so Red gets team ID 1 and Blue gets ID 2, the IDs that the later form bodies
    ''' post.
    ''' </summary>
    Public Sub Two_Teams()
        Alice = Player("alice")
        Bob = Player("bob")
        ' admin/admin is a login that the new database accepts. AdminPostsEditsAndDeletesNews
        ' relies on it too.
        Admin = Login("admin", "admin")
        Ask("/new_team", "name=Red&tag=R&description=&url=&passwd1=t&passwd2=t", Alice)
        Ask("/new_team", "name=Blue&tag=B&description=&url=&passwd1=u&passwd2=u", Bob)
        ' Red's score is written straight into the database instead of through a page, which gives
        ' Red more points than Blue's 0 so that Blue has a team above it to challenge.
        Call New Dbase().Set_Team_RankingScore(1, 1, 10)
    End Sub

    ' Blue challenges Red; then Red (or Player) answers with /accept_challenge or /decline_challenge.
    Public Function Challenge(ByVal Answer As String, Optional ByVal Player As String = Nothing) As String
        ' The fields are URL-encoded as a browser posts them: %3A is a colon, + is a space and %26
        ' is an ampersand. So the booking notes arrive as dm4 & ctf and come back as dm4 &amp; ctf
        ' on the current_challenge page.
        Ask("/challenge_team", "timedate=01%3A00+PM+1+Jan+2027&challengeserver=10.0.0.9&clientpassword=&bookingnotes=dm4+%26+ctf&teamid=1", Bob)
        ' A Nothing Player means Alice, Red's player, answers. Passing Bob answers from the
        ' challenging side. The page returned is the answer's page, not the challenge's.
        Return Ask(Answer, "roundchallenger=2&rounddefender=1", If(Player, Alice))
    End Function

    ' Blue's result of an accepted challenge: Blue 10, Red 3.
    Public Function Enter_Result() As String
        ' Bob posts this, so it is the challenger's entry. Red still has to accept it with
        ' /accept_result or dispute it with /decline_result.
        Return Ask("/enter_result", "roundchallenger=2&rounddefender=1&roundchallengerscore=10&rounddefenderscore=3", Bob)
    End Function

    Public Function Ladder() As String
        ' Keeps the text of each td cell that holds no tags and joins the texts with spaces. Cells
        ' with tags inside are skipped, which is why the expected ladders show rank, score and
        ' status but no team names. For example, after Red declines, the result is the four
        ' headers followed by 1 5 Free 2 0 Free.
        Return String.Join(" ", Regex.Matches(Ask("/ladder"), "<td>[^<]*</td>").Cast(Of Match)().Select(Function(Cell) Cell.Value))
    End Function
End Class

Public Class PagesTests

    <Fact>
    Public Sub WelcomeGoesHomeWithOneCompetition()
        ' With a single competition the root page is only a meta refresh to its /home.
        ' ServedCompetitionsAnswerOverLoopback shows the list that appears when there are two.
        Assert.Contains("<meta http-equiv=""refresh"" content=""0; Url=/home"">", New Competition().Ask("/"))
    End Sub

    <Fact>
    Public Sub HomeAndLadderOfferChallengesUpTheLadder()
        Dim Site As New Competition
        Site.Two_Teams()
        ' The admin posts a story so that Home has a news heading to show.
        Site.Ask("/post_news", "title=Welcome&story=Games+at+8", Site.Admin)
        Dim Teamless As String = Site.Player("dave")
        ' Dave has no team, so he sees the ladder but no Challenge link.
        Dim Home As String = Site.Ask("/home", Nothing, Teamless)
        Assert.Contains("Top 5 ladder", Home)
        Assert.Contains("<h1>Welcome</h1>", Home)
        Assert.DoesNotContain("Challenge</a>", Site.Ask("/ladder", Nothing, Teamless))
        ' Bob's Blue is below Red, so his ladder holds a hidden challenge form with Red's teamid 1
        ' and a link that submits that form by its name. Alice, at the top, gets no link.
        Assert.Contains("name=""teamid"" value=""1"">" & vbCrLf & "</form>" & vbCrLf & "<p><a href=""javascript:document.challenge_team0.submit()"">Challenge</a>", Site.Ask("/ladder", Nothing, Site.Bob))
        Assert.DoesNotContain("Challenge</a>", Site.Ask("/ladder", Nothing, Site.Alice))
    End Sub

    <Fact>
    Public Sub JoinLogInAndLogOut()
        Dim Site As New Competition
        ' Each invalid join is answered with its error on the same page, and the name ann is still
        ' free for the join below.
        Assert.Contains("You must enter a name.", Site.Ask("/join", "name=&passwd1=a&passwd2=a&icq=&url="))
        Assert.Contains("You must enter your password twice.", Site.Ask("/join", "name=ann&passwd1=a&passwd2=b&icq=&url="))
        ' Joining logs the new player in, and each login is a session of its own.
        Dim Joined As String = Regex.Match(Site.Ask("/join", "name=ann&passwd1=a&passwd2=a&icq=&url="), "Set-Cookie: (login=[^;]*);").Groups(1).Value
        Assert.Contains("Logged in as <b>ann</b>", Site.Ask("/home", Nothing, Joined))
        ' Two logins with the same name and password give two different cookies.
        Assert.NotEqual(Site.Login("ann", "a"), Site.Login("ann", "a"))
        Assert.Contains("already taken", Site.Ask("/join", "name=ann&passwd1=a&passwd2=a&icq=&url="))
        Dim Failed As String = Site.Ask("/check_login", "name=ann&passwd=b")
        ' A failed login still answers 200 and still sets a login cookie. The pattern allows any
        ' number of header lines between the status line and Set-Cookie.
        Assert.Matches("^HTTP/1.0 200 Document follows\r\n([^\r\n]+\r\n)*Set-Cookie: login=", Failed)
        Assert.Contains("Login Failed.", Failed)
        ' A player's login redirects to /player_home, while the admin's login redirects to /home.
        Assert.Contains("Url=/player_home", Site.Ask("/check_login", "name=ann&passwd=a"))
        Assert.Contains("Url=/home", Site.Ask("/check_login", "name=admin&passwd=admin"))
        Dim Ann As String = Site.Login("ann", "a")
        Assert.Contains("Logged in as <b>ann</b>", Site.Ask("/home", Nothing, Ann))
        ' Logout answers with a replacement login cookie. Sending that cookie back brings the
        ' login form, so the old session no longer counts.
        Dim Logged_out As String = Regex.Match(Site.Ask("/logout", Nothing, Ann), "Set-Cookie: (login=[^;]*);").Groups(1).Value
        Assert.Contains("action=""/check_login""", Site.Ask("/home", Nothing, Logged_out))
    End Sub

    <Fact>
    Public Sub TeamsAreMadeJoinedWithTheirPasswordAndShown()
        Dim Site As New Competition
        Site.Two_Teams()
        Dim Carol As String = Site.Player("carol")
        ' A missing tag and a team name that is already taken are both refused.
        Assert.Contains("You must enter a tag.", Site.Ask("/new_team", "name=Green&tag=&description=&url=&passwd1=g&passwd2=g", Carol))
        Assert.Contains("The team name is already taken.", Site.Ask("/new_team", "name=Red&tag=G&description=&url=&passwd1=g&passwd2=g", Carol))
        ' The join form lists the teams as options keyed by team ID.
        Assert.Contains("<option value=""2"">Blue</option>", Site.Ask("/join_team", Nothing, Carol))
        ' Team 1 is Red, whose password is t. The password u belongs to Blue.
        Assert.Contains("You entered an incorrect password.", Site.Ask("/join_team", "teamid=1&passwd1=u", Carol))
        ' The posted player_id does not decide who joins: the member list that follows shows
        ' carol, the logged-in player, on Red.
        Assert.Contains("You have joined a team.", Site.Ask("/join_team", "teamid=1&passwd1=t&player_id=2", Carol))
        Assert.Matches("<td>alice</td>[\s\S]*<td>carol</td>", Site.Ask("/my_team", Nothing, Carol))
        ' /public_team needs no login and picks the team by the posted teamid. An unknown ID gets
        ' an error page.
        Assert.Matches("<h1>Team - Blue</h1>[\s\S]*<td>bob</td>", Site.Ask("/public_team", "teamid=2"))
        Assert.Contains("There is no such team.", Site.Ask("/public_team", "teamid=9"))

        ' No team is made or joined without a login, and a posted player id is not the player.
        Assert.Contains("You must first join to create a team.", Site.Ask("/new_team", "name=Green&tag=G&description=&url=&passwd1=g&passwd2=g&player_id=5"))
        ' Without a cookie both forms refuse, even when a player_id is posted.
        Assert.Contains("You must first join as a player to join a team.", Site.Ask("/join_team", "teamid=1&passwd1=t&player_id=5"))
        Dim Erin As String = Site.Player("erin")
        ' The empty tag sends the form back with what was typed, HTML-escaped: %26 decodes to &,
        ' which is shown as &amp;.
        Assert.Contains("name=""name"" value=""R&amp;D""", Site.Ask("/new_team", "name=R%26D&tag=&description=&url=&passwd1=g&passwd2=g", Erin))
        ' The new team is Erin's even though player_id=1 is posted, as /my_team then shows.
        Assert.Contains("You have created a new team.", Site.Ask("/new_team", "name=R%26D&tag=E&description=&url=&passwd1=g&passwd2=g&player_id=1", Erin))
        Assert.Contains("Currently playing with <b>R&amp;D</b>", Site.Ask("/my_team", Nothing, Erin))
        ' After joining Red, Carol's player home links to her team page.
        Assert.Contains("View <a href=""my_team"">my team</a>", Site.Ask("/player_home", Nothing, Carol))
    End Sub

    <Fact>
    Public Sub ChallengesAreIssuedAcceptedAndDeclined()
        Dim Site As New Competition
        Site.Two_Teams()
        ' A challenge without timedate is refused, and so is one sent without a cookie.
        Assert.Contains("You must specify the time and date of the challenge.", Site.Ask("/challenge_team", "teamid=1", Site.Bob))
        Assert.Contains("You must login to issue a challenge.", Site.Ask("/challenge_team", "timedate=01%3A00+PM+1+Jan+2027&challengeserver=10.0.0.9&teamid=1"))
        ' Only the challenged team answers, and a challenge is declined and paid for once.
        Assert.Contains("You must have a challenge to decline it.", Site.Challenge("/decline_challenge", Site.Bob))
        Assert.Contains("You must have a challenge to accept it.", Site.Ask("/accept_challenge", "roundchallenger=2&rounddefender=1", Site.Bob))
        ' Challenge posts the challenge again, then Alice declines as Red. A second decline finds
        ' nothing to decline.
        Assert.Contains("You have rejected the challenge.", Site.Challenge("/decline_challenge"))
        Assert.Contains("There is no challenge to decline.", Site.Ask("/decline_challenge", "roundchallenger=2&rounddefender=1", Site.Alice))
        ' After the decline, the top row's score falls from the 10 set in Two_Teams to 5, the
        ' second row stays at 0, and both teams show as Free.
        Assert.Equal("<td>Ranking</td> <td>Team</td> <td>Score</td> <td>Status</td> <td>1</td> <td>5</td> <td>Free</td> <td>2</td> <td>0</td> <td>Free</td>", Site.Ladder())
        ' A fresh challenge is accepted this time. It then appears on /matches and on Red's
        ' current challenge page, with its server and escaped notes.
        Assert.Contains("You have accepted the challenge.", Site.Challenge("/accept_challenge"))
        Assert.Contains("<b>Blue</b> vs. <b>Red</b>", Site.Ask("/matches"))
        Assert.Contains("<tr><td>Game Server</td><td>10.0.0.9</td></tr><tr><td>Client Password</td><td></td></tr><tr><td>Admin Password</td><td></td></tr><tr><td>Notes (map, server settings, etc)</td><td>dm4 &amp; ctf</td></tr>", Site.Ask("/current_challenge", Nothing, Site.Alice))
        ' Accepting the same challenge a second time is refused.
        Assert.Contains("The challenge has already been accepted.", Site.Ask("/accept_challenge", "roundchallenger=2&rounddefender=1", Site.Alice))
    End Sub

    <Fact>
    Public Sub ResultsAreEnteredThenAcceptedOrDisputed()
        Dim Site As New Competition
        Site.Two_Teams()
        Site.Challenge("/accept_challenge")
        ' Without scores, the result form is shown with both scores starting at 0.
        Assert.Contains("name=""roundchallengerscore"" value=""0""", Site.Ask("/enter_result", "roundchallenger=2&rounddefender=1", Site.Bob))
        ' A score that is not a number is refused.
        Assert.Contains("The result must be a number.", Site.Ask("/enter_result", "roundchallenger=2&rounddefender=1&roundchallengerscore=ten&rounddefenderscore=3", Site.Bob))
        ' Only the two teams enter, accept or dispute a result, and only when logged in.
        Dim Carol As String = Site.Player("carol")
        ' Carol is on neither team, so she cannot enter a result.
        Assert.Contains("You can only enter a result in response to a challenge.", Site.Ask("/enter_result", "roundchallenger=2&rounddefender=1&roundchallengerscore=0&rounddefenderscore=9", Carol))
        Assert.Contains("Result has been entered.", Site.Enter_Result())
        ' Accepting without a login, or as Carol, is refused in the same way.
        Assert.Contains("You can only accept a result in response to a challenge.", Site.Ask("/accept_result", "roundchallenger=2&rounddefender=1"))
        Assert.Contains("You can only accept a result in response to a challenge.", Site.Ask("/accept_result", "roundchallenger=2&rounddefender=1", Carol))
        Assert.Contains("You can only dispute a result in response to a challenge.", Site.Ask("/decline_result", "roundchallenger=2&rounddefender=1"))
        ' Alice, for Red, accepts Blue's entry of 10 to 3.
        Assert.Contains("Result accepted.", Site.Ask("/accept_result", "roundchallenger=2&rounddefender=1", Site.Alice))
        ' Afterwards the top row and the second row both show a score of 10, and both teams are
        ' Free.
        Assert.Contains("<td>10</td> <td>Free</td> <td>2</td> <td>10</td> <td>Free</td>", Site.Ladder())

        ' A second round between the same pair: challenge, accept and enter again, then Alice
        ' disputes, and the admin's disputed list shows the round.
        Site.Challenge("/accept_challenge")
        Site.Enter_Result()
        Assert.Contains("Result disputed.", Site.Ask("/decline_result", "roundchallenger=2&rounddefender=1", Site.Alice))
        Assert.Contains("<p>Blue v. Red - ", Site.Ask("/disputed_results", Nothing, Site.Admin))
    End Sub

    <Fact>
    Public Sub MessagesShowTheirFormsAndTheMessagesApp()
        Dim Site As New Competition
        Site.Two_Teams()
        Site.Challenge("/accept_challenge")
        Site.Enter_Result()
        Dim Messages As String = Site.Ask("/messages", Nothing, Site.Alice)
        Assert.Contains("<form name=""accept"" method=""post"" action=""accept_result"">", Messages)
        Assert.Contains(">Blue</a> has challenged <a href=", Messages)
        Assert.Contains("action=""accept_result"">", Site.Ask("/player_home", Nothing, Site.Alice))
        Dim App As String = Site.Ask("/messages.app.htm", Nothing, Site.Bob)
        ' The app page is served with at least one header line, then a blank line, then the HTML.
        Assert.Matches("^HTTP/1.0 200 Document follows\r\n(.+\r\n)+\r\n<html>", App)
        Assert.Contains("Logged in as <b>bob</b>", App)
        ' Without a login, the app page tells the visitor to log in.
        Assert.Contains("You must be logged in", Site.Ask("/messages.app.htm"))
    End Sub

    <Fact>
    Public Sub AdminPostsEditsAndDeletesNews()
        Dim Site As New Competition
        Dim Admin As String = Site.Login("admin", "admin")
        ' Without the admin cookie, posting news is refused.
        Assert.Contains("Error - admin only function.", Site.Ask("/post_news", "title=x&story=y"))
        Assert.Contains("The news item has been posted.", Site.Ask("/post_news", "title=Finals&story=At+9", Admin))
        ' newsid=1 is the first item in the new database. Without a title the edit form comes back
        ' filled in; with a title and story the item is changed.
        Assert.Contains("value=""Finals""", Site.Ask("/edit_news", "newsid=1", Admin))
        Assert.Contains("The news item has been updated.", Site.Ask("/edit_news", "newsid=1&title=Semis&story=At+10", Admin))
        Assert.Contains("<h1>Semis</h1>", Site.Ask("/home"))
        Assert.Contains("The news item has been deleted.", Site.Ask("/delete_news", "newsid=1", Admin))
        ' The deleted item no longer shows on the home page, which needs no login.
        Assert.DoesNotContain("<h1>Semis</h1>", Site.Ask("/home"))
    End Sub

    <Fact>
    Public Sub AdminResolvesADispute()
        Dim Site As New Competition
        Site.Two_Teams()
        Site.Challenge("/accept_challenge")
        Site.Enter_Result()
        Site.Ask("/decline_result", "roundchallenger=2&rounddefender=1", Site.Alice)
        ' Asked without resolved, the page shows the disputed result of round 1, with Blue's
        ' entered 10.
        Assert.Contains("name=""result1"" value=""10""", Site.Ask("/resolve_disputes", "roundid=1", Site.Admin))
        Assert.Contains("The result must be a number.", Site.Ask("/resolve_disputes", "resolved=1&result1=x&result2=6&roundid=1", Site.Admin))
        ' With resolved=1, the admin's scores settle the dispute. A second attempt finds no open
        ' dispute.
        Assert.Contains("The dispute has been resolved.", Site.Ask("/resolve_disputes", "resolved=1&result1=2&result2=6&roundid=1", Site.Admin))
        Assert.Contains("There is no such dispute to resolve.", Site.Ask("/resolve_disputes", "resolved=1&result1=2&result2=6&roundid=1", Site.Admin))
        ' Resolving with 2 and 6 leaves the top row at 20 and the second row at 0.
        Assert.Contains("<td>1</td> <td>20</td> <td>Free</td> <td>2</td> <td>0</td> <td>Free</td>", Site.Ladder())
        Assert.Contains("There are currently no disputed results.", Site.Ask("/disputed_results", Nothing, Site.Admin))
    End Sub

    <Fact>
    Public Sub AdminAddsAFileThatEveryoneSees()
        Dim Site As New Competition
        Dim Admin As String = Site.Login("admin", "admin")
        ' A new database lists no files.
        Assert.Contains("There are no files to download.", Site.Ask("/files"))
        ' The file name is required.
        Assert.Contains("You need to name the file.", Site.Ask("/add_file", "name=&description=&url=http%3A%2F%2Fx", Admin))
        Assert.Contains("The file was added to the list", Site.Ask("/add_file", "name=Maps&description=All+maps&url=http%3A%2F%2Ffiles%2Fmaps.zip", Admin))
        ' The url field, once %3A%2F%2F is decoded, becomes the link target, and the list is shown
        ' to a visitor with no login.
        Assert.Matches("<b>Maps</b>[\s\S]*All maps[\s\S]*<a href=""http://files/maps.zip"">", Site.Ask("/files"))
    End Sub

    <Fact>
    Public Sub AdminControlsTheGamesAndTheTheme()
        Dim Site As New Competition
        Site.Two_Teams()
        ' Pausing shows the paused banner and removes Bob's challenge link. Starting again brings
        ' the Pause button back.
        Assert.Contains("GAMES ARE CURRENTLY PAUSED", Site.Ask("/control", "pause=1&Submit=Pause", Site.Admin))
        Assert.DoesNotContain("Challenge</a>", Site.Ask("/ladder", Nothing, Site.Bob))
        Assert.Contains("value=""Pause""", Site.Ask("/control", "pause=0&Submit=Start", Site.Admin))
        ' Each setting is posted with its change flag and its submit field, and the form comes
        ' back showing the saved value.
        Assert.Contains("name=""ttr1"" value=""30""", Site.Ask("/control", "ttr_change=true&ttr1=30&Submit2=Save", Site.Admin))
        Assert.Contains("name=""ttp1"" value=""20""", Site.Ask("/control", "ttp_change=true&ttp1=20&Submit3=Save", Site.Admin))
        ' After the admin password changes, the admin logs in with the new one.
        Site.Ask("/control", "adminpassword_change=true&adminpassword1=secret&Submit4=Save", Site.Admin)
        Dim Admin As String = Site.Login("admin", "secret")
        Assert.Contains("Server restarted.", Site.Ask("/restart", Nothing, Admin))
        ' Without themename, the form shows default.theme. Naming a theme that has no directory
        ' gives an error.
        Assert.Contains("name=""themename"" value=""default.theme""", Site.Ask("/change_theme", Nothing, Admin))
        Assert.Contains("Theme has been changed.", Site.Ask("/change_theme", "themename=default.theme", Admin))
        Assert.Contains("can not locate theme directory", Site.Ask("/change_theme", "themename=none.theme", Admin))
        ' A player's cookie is not enough for /control.
        Assert.Contains("Error - admin only function.", Site.Ask("/control", Nothing, Site.Bob))
    End Sub

    <Fact>
    Public Sub ProfileAndTheOtherPages()
        Dim Site As New Competition
        Dim Ann As String = Site.Player("ann")
        ' Passwords that differ are refused.
        Assert.Contains("You must enter your password twice.", Site.Ask("/edit_profile", "name=anna&passwd1=a&passwd2=b&icq=&url=", Ann))
        ' The update page echoes the name, password, icq and url, decoded from the form.
        Assert.Contains("Updated as anna,new,42,http://ann", Site.Ask("/edit_profile", "name=anna&passwd1=new&passwd2=new&icq=42&url=http%3A%2F%2Fann", Ann))
        ' The new name and password now log in, and the old name with pw fails.
        Assert.Contains("Url=/player_home", Site.Ask("/check_login", "name=anna&passwd=new"))
        Assert.Contains("Login Failed.", Site.Ask("/check_login", "name=ann&passwd=pw"))
        ' Rules and information pages answer without a login.
        Assert.Contains("<h1>Rules</h1><p><p class=""normal_text"">Challenge", Site.Ask("/rules"))
        Assert.Contains("<h1>Information</h1><p><p class=""normal_text"">", Site.Ask("/information"))
        Assert.Contains("<h1>About LAN-in-a-Box</h1>", Site.Ask("/about"))
        ' /get_server_list returns the competitions as XML, including Quake, which the constructor
        ' added.
        Assert.Contains("<ServerName>Quake</ServerName>", Site.Ask("/get_server_list"))
        ' The 39 characters are the 29 of the status line, two CRLFs with no headers between them,
        ' and the 6 of the GIF89a signature.
        Assert.Equal("HTTP/1.0 200 Document follows" & vbCrLf & vbCrLf & "GIF89a", Site.Ask("/images/login.gif").Substring(0, 39))
        ' A missing image ends in the 404 text after the blank line.
        Assert.EndsWith(vbCrLf & vbCrLf & "404 - Document not found.", Site.Ask("/images/none.gif"))
    End Sub
End Class
