Imports System.Math
Imports DBClass.OLEDatabase

Public Class Dbase
    Private blQuery, blCreate, blInsert, blUpdate As Boolean
    ''' <summary>
    ''' One database object serves every method, and each query overwrites its SQL and its result
    ''' set, so a method that runs several queries in a row must read each result before starting
    ''' the next.
    ''' </summary>
    Private myDb As New DBClass.OLEDatabase
    Private iCount As Integer


    Sub New()

        ' The file name is set once, when the object is built, before any method can run a query.
        myDb.Filename = "LIAB.mdb"

    End Sub

    ''' <summary>
    ''' Doubles each occurrence of the quote mark so that a value spliced between two such marks
    ''' stays one literal, e.g. Escape("O'Neil", "'") gives "O''Neil". Nothing becomes an empty
    ''' string. The mark passed in must match the delimiter the caller writes around the value,
    ''' which is a double quote by default.
    ''' </summary>
    Private Function Escape(ByVal Value As String, Optional ByVal QuoteMark As String = """") As String
        If Value Is Nothing Then Return ""
        Return Value.Replace(QuoteMark, QuoteMark & QuoteMark)
    End Function

    ''' <summary>
    ''' The time stamp is Now converted to text in the current culture's format, and Get_All_News
    ''' sorts on that stored value. Always returns True; a failing ExecSQL is not caught here.
    ''' </summary>
    Public Function Add_News(ByVal ServerID As Integer, ByVal NewsHeading As String, ByVal NewsBody As String) As Boolean

        With myDb
            .SQL = "INSERT INTO News ( NewsServerID, NewsHeading, NewsBody, NewsTimeDate ) "
            .SQL &= "VALUES (" & ServerID.ToString & ", """ & Escape(NewsHeading) & """, """ & Escape(NewsBody) & """, """ & Now.ToString & """);"
            .ExecSQL()
        End With
        Return True
    End Function

    ''' <summary>
    ''' Both ServerID and NewsID must match, so passing a news ID that belongs to another server
    ''' updates no rows. NewsTimeDate is left unchanged, so editing a news item does not change its
    ''' place in Get_All_News.
    ''' </summary>
    Public Function Update_News(ByVal ServerID As Integer, ByVal NewsID As Integer, ByVal NewsHeading As String, ByVal NewsBody As String) As Boolean

        With myDb
            .SQL = "UPDATE News "
            .SQL &= "SET NewsHeading=""" & Escape(NewsHeading) & """, NewsBody=""" & Escape(NewsBody) & """ "
            .SQL &= "WHERE ((NewsServerID=" & ServerID.ToString & ") AND (NewsID=" & NewsID.ToString & "));"
            .ExecSQL()
        End With
        Return True
    End Function

    ''' <summary>
    ''' Returns every news row for the server, newest first, as the whole data set; an empty table
    ''' means the server has no news.
    ''' </summary>
    Public Function Get_All_News(ByVal ServerID As Integer) As DataSet
        With myDb
            .SQL = "SELECT NewsID, NewsHeading, NewsBody, NewsTimeDate "
            .SQL &= "FROM News "
            .SQL &= "WHERE ((NewsServerID)=" & ServerID.ToString & ") "
            .SQL &= "ORDER BY NewsTimeDate DESC;"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' Selects at most the one item matching both IDs; the caller gets an empty table when the ID
    ''' belongs to a different server.
    ''' </summary>
    Public Function Get_News(ByVal ServerID As Integer, ByVal NewsID As Integer) As DataSet
        With myDb
            .SQL = "SELECT NewsID, NewsHeading, NewsBody, NewsTimeDate "
            .SQL &= "FROM News "
            .SQL &= "WHERE ((NewsServerID=" & ServerID.ToString & ") AND (NewsID=" & NewsID.ToString & "));"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' Removes the row only when the news ID and the server ID both match, as Update_News does.
    ''' </summary>
    Public Function Delete_News(ByVal ServerID As Integer, ByVal NewsID As Integer) As Boolean
        With myDb
            .SQL = "DELETE News.NewsID, News.NewsServerID, News.NewsServerID, News.NewsHeading, News.NewsBody, News.NewsTimeDate "
            .SQL &= "FROM News "
            .SQL &= "WHERE ((NewsServerID=" & ServerID.ToString & ") AND (NewsID=" & NewsID.ToString & "));"
            .ExecSQL()
        End With
        Return True

    End Function


    ''' <summary>
    ''' Takes in messages from every server and every team, newest first, whose MessageType is one
    ''' of the three listed codes.
    ''' </summary>
    Public Function Get_All_Messages_That_Need_a_Response() As DataSet
        With myDb
            .SQL = "SELECT * "
            .SQL &= "FROM Messages "
            .SQL &= "WHERE (((Messages.MessageType)=202) OR ((Messages.MessageType)=203) OR ((Messages.MessageType)=205)) "
            .SQL &= "ORDER BY Messages.MessageSentDateTime DESC;"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet
    End Function

    ''' <summary>
    ''' Takes every message addressed to the given team, answered or not, newest first.
    ''' </summary>
    Public Function Get_All_Messages(ByVal MessageTeamReceive As Integer) As DataSet
        With myDb
            .SQL = "SELECT * "
            .SQL &= "FROM Messages "
            .SQL &= "WHERE (((Messages.MessageTeamReceive)=" & MessageTeamReceive.ToString & ")) "
            .SQL &= "ORDER BY Messages.MessageSentDateTime DESC;"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' Gives one row per membership of the player, pairing the team ID with the port and name of
    ''' the server that membership belongs to.
    ''' </summary>
    Public Function Get_Teams_for_Player(ByVal PlayerID As Integer) As DataSet
        With myDb
            .SQL = "SELECT Members.MemberTeamID, Servers.ServerPort, Servers.ServerName "
            .SQL &= "FROM Members INNER JOIN Servers ON Members.MemberServerID = Servers.ServerID "
            .SQL &= "WHERE (((Members.MemberPlayerID)=" & PlayerID.ToString & "));"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' The join matches a team only on the membership row of its captain (TeamCaptain equal to
    ''' MemberPlayerID), so each team appears once per server on which its captain is a member, and
    ''' teams whose captain has no membership there are left out.
    ''' </summary>
    Public Function Get_Teams_for_Server(ByVal ServerID As Integer) As DataSet
        With myDb
            .SQL = "SELECT Teams.TeamID, Teams.TeamName, Members.MemberServerID "
            .SQL &= "FROM Teams INNER JOIN Members ON (Teams.TeamCaptain = Members.MemberPlayerID) AND (Teams.TeamID = Members.MemberTeamID) "
            .SQL &= "WHERE (((Members.MemberServerID)=" & ServerID.ToString & "));"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' Send_Message_Response overwrites MessageResponseType on the original message, so a message
    ''' drops out of this list once it is answered with a nonzero type.
    ''' </summary>
    Public Function Get_Outstanding_Messages(ByVal MessageTeamReceive As Integer) As DataSet

        With myDb
            .SQL = "SELECT * "
            .SQL &= "FROM Messages "
            .SQL &= "WHERE (((Messages.MessageTeamReceive)=" & MessageTeamReceive.ToString & ") AND ((Messages.MessageResponseType)=0)) "
            .SQL &= "ORDER BY Messages.MessageSentDateTime DESC;"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet
    End Function

    ''' <summary>
    ''' Inserts one message row. ServerID takes no part in the row, and MessageSentDateTime is Now
    ''' as culture-formatted text, which the newest-first queries sort on.
    ''' </summary>
    Public Function Send_Message(ByVal ServerID As Integer, ByVal MessageText As String, ByVal MessageTeamReceive As Integer, ByVal MessageTeamSend As Integer, ByVal MessagePlayerSend As Integer, ByVal MessageType As Integer, ByVal MessageResponseRequiredDateTime As String, ByVal MessageResponseType As Integer, ByVal MessageResponseText As String) As Boolean

        With myDb
            .SQL = "INSERT INTO Messages ( MessageText, MessageTeamReceive, MessageTeamSend, MessagePlayerSend, MessageType, MessageSentDateTime, MessageResponseRequiredDateTime, MessageResponseType, MessageResponseText ) "
            ' Text values here are wrapped in single quotes, so Escape is called with "'" to
            ' double any apostrophe in them; numeric IDs are written as bare numbers.
            .SQL &= "VALUES ('" & Escape(MessageText, "'") & "', " & MessageTeamReceive.ToString & ", " & MessageTeamSend.ToString & ", " & MessagePlayerSend.ToString & ", " & MessageType.ToString & ", '" & Now.ToString() & "', '" & Escape(MessageResponseRequiredDateTime, "'") & "', " & MessageResponseType.ToString & ", '" & Escape(MessageResponseText, "'") & "' );"
            .ExecSQL()
        End With
        Return True

    End Function

    ''' <summary>
    ''' Two steps: the original message gets its response type, response text and required date
    ''' written onto it, then a return message goes out through Send_Message. The update comes
    ''' first, so a failing ExecSQL stops the method before any return message is written.
    ''' </summary>
    Public Function Send_Message_Response(ByVal ServerID As Integer, ByVal MessageID As Integer, ByVal MessageResponseType As Integer, ByVal MessageResponseText As String, ByVal MessageTeamSend As Integer, ByVal MessageTeamReceive As Integer, ByVal ReturnMessageType As Integer, ByVal ReturnMessageText As String, ByVal ReturnMessageResponseText As String, ByVal MessageResponseRequiredDateTime As String) As Boolean

        With myDb
            .SQL = "UPDATE Messages SET MessageResponseType = " & MessageResponseType.ToString & ", MessageResponseText=""" & Escape(MessageResponseText) & """, MessageResponseRequiredDateTime=""" & Escape(MessageResponseRequiredDateTime) & """ "
            .SQL &= "WHERE (MessageID=" & MessageID.ToString & ");"
            .ExecSQL()
        End With

        ' By position, the return message is addressed to the MessageTeamSend argument and sent
        ' from MessageTeamReceive, has sender player 0, and takes ReturnMessageType as both its
        ' MessageType and its MessageResponseType.
        Send_Message(ServerID, ReturnMessageText, MessageTeamSend, MessageTeamReceive, 0, ReturnMessageType, MessageResponseRequiredDateTime, ReturnMessageType, ReturnMessageResponseText)

        Return True
    End Function

    ''' <summary>
    ''' Rows are ordered newest first, so Rows(0) is the latest message of that type between the two
    ''' teams; its MessageID is converted to String on return. With no matching message, Rows(0)
    ''' throws to the caller.
    ''' </summary>
    Public Function Get_Latest_MessageID(ByVal ServerID As Integer, ByVal MessageType As Integer, ByVal RoundChallenger As Integer, ByVal RoundDefender As Integer) As String

        With myDb
            .SQL = "SELECT MessageID, MessageSentDateTime "
            .SQL &= "FROM Messages "
            .SQL &= "WHERE ((MessageType=" & MessageType.ToString & ") AND (MessageTeamSend=" & RoundChallenger.ToString & ") AND (MessageTeamReceive=" & RoundDefender.ToString & ")) "
            .SQL &= "ORDER BY MessageSentDateTime DESC;"
            .ExecSQL()
        End With

        Return myDb.Data.dDataSet.Tables(0).Rows(0)("MessageID")

    End Function

    ''' <summary>
    ''' Filters on MessageResponseType, not MessageType, so it finds messages to the team whose
    ''' recorded response code is 202.
    ''' </summary>
    Public Function Get_All_Outstanding_Challenge_Messages(ByVal MessageTeamReceive As Integer) As DataSet
        With myDb
            .SQL = "SELECT * "
            .SQL &= "FROM Messages "
            .SQL &= "WHERE (((Messages.MessageTeamReceive)=" & MessageTeamReceive.ToString & ") AND ((Messages.MessageResponseType)=202)) "
            .SQL &= "ORDER BY Messages.MessageSentDateTime DESC;"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet
    End Function

    ''' <summary>
    ''' The inner join keeps only teams that have a Rankings row for this server, so a team with no
    ''' ranking row never appears on the ladder. The highest RankingTeamScore comes first.
    ''' </summary>
    Public Function Get_Ladder(ByVal ServerID As Integer) As DataSet

        With myDb
            .SQL = "SELECT Teams.TeamName, Teams.TeamTag, Teams.TeamID, Teams.TeamStatus, Rankings.RankingTeamScore "
            .SQL &= "FROM Teams INNER JOIN Rankings ON Teams.TeamID = Rankings.RankingTeamID "
            .SQL &= "WHERE (((Rankings.RankingServerID)=" & ServerID.ToString & ")) "
            .SQL &= "ORDER BY Rankings.RankingTeamScore DESC;"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' The lookup is by TeamID alone, so the value is the same whichever server is given.
    ''' </summary>
    Public Function Get_Team_Status(ByVal ServerID As Integer, ByVal TeamID As Integer) As String

        With myDb
            .SQL = "SELECT TeamStatus "
            .SQL &= "FROM Teams "
            .SQL &= "WHERE (TeamID=" & TeamID.ToString & ");"
            .ExecSQL()
        End With
        ' A team ID with no row makes Rows(0) throw, and the catch turns that into "". A null
        ' TeamStatus fails the String conversion and also ends up as "".
        Try
            Return myDb.Data.dDataSet.Tables(0).Rows(0)("TeamStatus")
        Catch

            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns every link row for the server. Add_Link also uses this result for the table layout
    ''' of a new row.
    ''' </summary>
    Public Function Get_Files(ByVal ServerID As Integer) As DataSet
        With myDb
            .SQL = "SELECT * "
            .SQL &= "FROM Links "
            .SQL &= "WHERE ((LinkServerID)=" & ServerID.ToString & "); "
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    Public Function Add_Link(ByVal ServerID As Integer, ByVal LinkName As String, ByVal LinkDescription As String, ByVal LinkURL As String) As Boolean
        ' Save sends the new row through the command builder, with its values as parameters.
        Dim Link As DataRow = Get_Files(ServerID).Tables(0).NewRow()
        ' The new row comes from the Links table Get_Files just loaded, so it has that table's
        ' columns, and no other query runs between that load and Save.
        Link("LinkServerID") = ServerID
        Link("LinkName") = LinkName
        Link("LinkDescription") = LinkDescription
        Link("LinkURL") = LinkURL
        Link.Table.Rows.Add(Link)
        myDb.Save()
        Return True

    End Function

    ''' <summary>
    ''' Inserts the round with RoundStatus "Game pending", the state that Get_Challenge,
    ''' Get_Upcoming_Challenges and the pending-game lookups select on. The two team updates run
    ''' afterwards, so if the insert throws, neither team is marked.
    ''' </summary>
    Public Function Challenge(ByVal ServerID As Integer, ByVal RoundChallenger As Integer, ByVal RoundDefender As Integer, ByVal RoundGameServer As String, ByVal RoundTime As String, ByVal RoundClientPassword As String, ByVal RoundAdminPassword As String, ByVal RoundNotes As String) As Boolean

        With myDb
            .SQL = "INSERT INTO Rounds ( RoundChallenger, RoundDefender, RoundGameServer, RoundTime, RoundClientPassword, RoundServerID, RoundAdminPassword, RoundNotes, RoundStatus ) "
            .SQL &= "VALUES (" & RoundChallenger.ToString & ", " & RoundDefender.ToString & ", """ & Escape(RoundGameServer) & """, """ & Escape(RoundTime) & """, """ & Escape(RoundClientPassword) & """, " & ServerID.ToString & ", """ & Escape(RoundAdminPassword) & """, """ & Escape(RoundNotes) & """, ""Game pending"" );"
            .ExecSQL()
        End With

        ' Both teams are marked busy with the same status text the round carries.
        Change_Team_Status(RoundChallenger, "Game pending")
        Change_Team_Status(RoundDefender, "Game pending")

        Return True

    End Function

    ''' <summary>
    ''' Updates by TeamID only, with the status spliced between double quotes after escaping.
    ''' </summary>
    Public Function Change_Team_Status(ByVal TeamID As Integer, ByVal Status As String) As Boolean

        With myDb
            .SQL = "UPDATE Teams "
            .SQL &= "SET TeamStatus=""" & Escape(Status) & """ "
            .SQL &= "WHERE (TeamID=" & TeamID.ToString & ");"
            .ExecSQL()
        End With
        Return True

    End Function

    ''' <summary>
    ''' The join links a round to a team when that team is either the defender or the challenger.
    ''' Restricting to the player's memberships on this server gives every pending round involving
    ''' any of the player's teams there, ordered by RoundTime.
    ''' </summary>
    Public Function Get_Challenge(ByVal ServerID As Integer, ByVal PlayerID As Integer) As DataSet

        With myDb
            .SQL = "SELECT Rounds.* "
            .SQL &= "FROM (Teams INNER JOIN Members ON (Teams.TeamID = Members.MemberTeamID)) INNER JOIN Rounds ON (Teams.TeamID = Rounds.RoundDefender) OR (Teams.TeamID = Rounds.RoundChallenger) "
            .SQL &= "WHERE (((Members.MemberServerID)=" & ServerID.ToString & ") AND ((Members.MemberPlayerID)=" & PlayerID.ToString & ")) AND ((Rounds.RoundStatus)=""Game pending"") "
            .SQL &= "ORDER BY Rounds.RoundTime;"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' Looks for a message with type and response type 203 received by the challenger while a
    ''' matching round is still "Game pending". Returns False when such a row exists, and True when
    ''' there is none or when reading the result fails.
    ''' </summary>
    Public Function Has_Pending_Game_Been_Accepted(ByVal Serverid As Integer, ByVal RoundChallenger As Integer, ByVal RoundDefender As Integer) As Boolean
        With myDb
            .SQL = "SELECT Messages.MessageID, Rounds.RoundChallengerScore, Rounds.RoundDefender, Rounds.RoundStatus "
            ' The join is on the challenger alone, so any 203/203 message that team received
            ' counts, whichever team it came from.
            .SQL &= "FROM (Messages INNER JOIN Rounds ON  Messages.MessageTeamReceive = Rounds.RoundChallenger) "
            .SQL &= "WHERE (((Messages.MessageType)=203) AND ((Messages.MessageResponseType)=203) AND((Rounds.RoundChallenger)=" & RoundChallenger.ToString & ") AND ((Rounds.RoundDefender)=" & RoundDefender.ToString & ") AND ((Rounds.RoundStatus)=""Game pending""));"
            .ExecSQL()
        End With
        Try
            With myDb.Data
                If .dDataSet.Tables(0).Rows.Count > 0 Then
                    Return False
                Else
                    Return True
                End If
            End With
        Catch
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Counts the pending rounds between the two teams in that direction only; a round in which the
    ''' roles are reversed is not counted.
    ''' </summary>
    Public Function Get_Number_of_Pending_Games(ByVal Serverid As Integer, ByVal RoundChallenger As Integer, ByVal RoundDefender As Integer) As String
        With myDb
            .SQL = "SELECT Rounds.RoundID "
            .SQL &= "FROM Rounds "
            .SQL &= "WHERE (((Rounds.RoundChallenger)=" & RoundChallenger.ToString & ") AND ((Rounds.RoundDefender)=" & RoundDefender.ToString & ") AND ((Rounds.RoundStatus)=""Game pending""));"
            .ExecSQL()
        End With
        Try
            With myDb.Data
                ' The Integer count is converted to String on return, e.g. two pending rounds give
                ' "2"; the catch gives "" if reading fails.
                Return .dDataSet.Tables(0).Rows.Count
            End With
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the first pending round's ID for that challenger and defender, or "" when there is
    ''' none.
    ''' </summary>
    Public Function Get_RoundID_For_Pending_Game(ByVal Serverid As Integer, ByVal RoundChallenger As Integer, ByVal RoundDefender As Integer) As String
        With myDb
            .SQL = "SELECT Rounds.RoundID "
            .SQL &= "FROM Rounds "
            .SQL &= "WHERE (((Rounds.RoundChallenger)=" & RoundChallenger.ToString & ") AND ((Rounds.RoundDefender)=" & RoundDefender.ToString & ") AND ((Rounds.RoundStatus)=""Game pending""));"
            .ExecSQL()
        End With
        Try
            With myDb.Data
                Return .dDataSet.Tables(0).Rows(0)("RoundID")
            End With
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Same as Get_RoundID_For_Pending_Game but looks for status "Result pending", the state
    ''' Enter_Result leaves a round in.
    ''' </summary>
    Public Function Get_RoundID_For_Pending_Result(ByVal Serverid As Integer, ByVal RoundChallenger As Integer, ByVal RoundDefender As Integer) As String
        With myDb
            .SQL = "SELECT Rounds.RoundID "
            .SQL &= "FROM Rounds "
            .SQL &= "WHERE (((Rounds.RoundChallenger)=" & RoundChallenger.ToString & ") AND ((Rounds.RoundDefender)=" & RoundDefender.ToString & ") AND ((Rounds.RoundStatus)=""Result pending""));"
            .ExecSQL()
        End With
        Try
            With myDb.Data
                Return .dDataSet.Tables(0).Rows(0)("RoundID")
            End With
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Writes both scores and moves the round to "Result pending", where it waits for Accept_Result
    ''' or Dispute_Result. It does not change either team's status or ranking.
    ''' </summary>
    Public Function Enter_Result(ByVal ServerID As Integer, ByVal RoundID As Integer, ByVal RoundChallengerScore As Integer, ByVal RoundDefenderScore As Integer) As Boolean

        With myDb
            .SQL = "UPDATE Rounds "
            .SQL &= "SET RoundChallengerScore=" & RoundChallengerScore.ToString & ", RoundDefenderScore=" & RoundDefenderScore.ToString & ", RoundStatus=""Result pending"" "
            .SQL &= "WHERE (RoundID=" & RoundID.ToString & ");"
            .ExecSQL()
        End With
        Return True

    End Function

    ''' <summary>
    ''' Moves the round to "Complete", after which no pending lookup or Get_Disputed_Results returns
    ''' it.
    ''' </summary>
    Public Function Accept_Result(ByVal ServerID As Integer, ByVal RoundID As Integer) As Boolean

        With myDb
            .SQL = "UPDATE Rounds "
            .SQL &= "SET RoundStatus=""Complete"" "
            .SQL &= "WHERE (RoundID=" & RoundID.ToString & ");"
            .ExecSQL()
        End With
        Return True

    End Function

    ''' <summary>
    ''' Moves the round to "Disputed", which is the status Get_Disputed_Results lists.
    ''' </summary>
    Public Function Dispute_Result(ByVal ServerID As Integer, ByVal RoundID As Integer) As Boolean

        With myDb
            .SQL = "UPDATE Rounds "
            .SQL &= "SET RoundStatus=""Disputed"" "
            .SQL &= "WHERE (RoundID=" & RoundID.ToString & ");"
            .ExecSQL()
        End With
        Return True

    End Function

    ''' <summary>
    ''' Lists every round on the server whose result was disputed.
    ''' </summary>
    Public Function Get_Disputed_Results(ByVal ServerID As Integer) As DataSet

        With myDb
            .SQL = "SELECT * "
            .SQL &= "FROM Rounds "
            .SQL &= "WHERE (((RoundServerID)=" & ServerID.ToString & ") AND ((RoundStatus)=""Disputed""));"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' No return type is declared, so the value comes back as Object: the ServerID from the first
    ''' membership row of the team, or "" when the team has none.
    ''' </summary>
    Public Function Get_ServerID_by_TeamID(ByVal TeamID As Integer)

        With myDb
            .SQL = "SELECT ServerID "
            .SQL &= "FROM Members INNER JOIN Servers ON Members.MemberServerID = Servers.ServerID "
            .SQL &= "WHERE ((Members.MemberTeamID)=" & TeamID.ToString & ");"
            .ExecSQL()
        End With

        Try
            Return myDb.Data.dDataSet.Tables(0).Rows(0)("ServerID")
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Updates only the row matching both server and team. If Add_Team never created that ranking
    ''' row, nothing changes and the method still returns True.
    ''' </summary>
    Public Function Set_Team_RankingScore(ByVal ServerID As Integer, ByVal TeamID As Integer, ByVal TeamScore As Integer) As Boolean

        With myDb
            .SQL = "UPDATE Rankings "
            .SQL &= "SET RankingTeamScore=" & TeamScore.ToString & " "
            .SQL &= "WHERE ((RankingServerID=" & ServerID.ToString & ") AND (RankingTeamID=" & TeamID.ToString & "));"
            .ExecSQL()
        End With

        Return True

    End Function



    ''' <summary>
    ''' The lookup is by RoundID alone, so a round from another server is returned too.
    ''' </summary>
    Public Function Get_Round(ByVal ServerID As Integer, ByVal RoundID As Integer) As DataSet

        With myDb
            .SQL = "SELECT * "
            .SQL &= "FROM Rounds "
            .SQL &= "WHERE (RoundID=" & RoundID.ToString & ");"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' Reads the score by TeamID only, taking the first ranking row returned. With no ranking row,
    ''' Rows(0) throws to the caller, because there is no catch here.
    ''' </summary>
    Public Function Get_Ranking_Score(ByVal ServerID As Integer, ByVal TeamID As Integer) As String

        With myDb
            .SQL = "SELECT RankingTeamScore "
            .SQL &= "FROM Rankings "
            .SQL &= "WHERE (RankingTeamID=" & TeamID.ToString & ");"
            .ExecSQL()
        End With

        With myDb.Data
            Return .dDataSet.Tables(0).Rows(0)("RankingTeamScore")
        End With


    End Function

    ''' <summary>
    ''' Lists the server's rounds that still have status "Game pending", in no set order.
    ''' </summary>
    Public Function Get_Upcoming_Challenges(ByVal ServerID As Integer) As DataSet

        With myDb
            .SQL = "SELECT * "
            .SQL &= "FROM Rounds "
            .SQL &= "WHERE (RoundServerID=" & ServerID.ToString & ") AND (RoundStatus=""Game pending"");"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' Three steps in order: insert the team with status "Waiting", read back its new ID by name
    ''' and password, then insert a ranking row with score 0 for the server. The read has to follow
    ''' the insert, because the ranking row needs the ID the database assigned. If several teams
    ''' share the same name and password, the first row returned gets the ranking.
    ''' </summary>
    Public Function Add_Team(ByVal ServerID As Integer, ByVal TeamName As String, ByVal TeamPassword As String, ByVal TeamURL As String, ByVal TeamCaptain As String, ByVal TeamNotes As String, ByVal TeamTag As String) As Boolean
        With myDb
            .SQL = "INSERT INTO Teams ( TeamName, TeamURL, TeamCaptain, TeamNotes, TeamPassword, TeamTag, TeamStatus ) "
            .SQL &= "VALUES (""" & Escape(TeamName) & """, """ & Escape(TeamURL) & """, """ & Escape(TeamCaptain) & """, """ & Escape(TeamNotes) & """, """ & Escape(TeamPassword) & """, """ & Escape(TeamTag) & """, ""Waiting"" );"
            .ExecSQL()
        End With

        Dim TeamID As Integer = Get_Team_ID_by_Name_and_Password(ServerID, TeamName, TeamPassword)

        With myDb
            .SQL = "INSERT INTO Rankings ( RankingServerID, RankingTeamScore, RankingTeamID ) "
            ' Every value here, numbers included, is written between double quotes, so the ranking
            ' row starts at score 0 for this server and team.
            .SQL &= "VALUES (""" & ServerID.ToString & """, ""0"", """ & TeamID.ToString & """);"
            .ExecSQL()
        End With
        Return True

    End Function

    ''' <summary>
    ''' Matches on name and password across all servers, and takes the first row. With no match,
    ''' Rows(0) throws to the caller.
    ''' </summary>
    Public Function Get_Team_ID_by_Name_and_Password(ByVal ServerID As Integer, ByVal TeamName As String, ByVal TeamPassword As String) As Integer

        With myDb
            .SQL = "SELECT Teams.TeamID "
            .SQL &= "FROM Teams "
            .SQL &= "WHERE (((Teams.TeamName)=""" & Escape(TeamName) & """) AND ((Teams.TeamPassword)=""" & Escape(TeamPassword) & """));"
            .ExecSQL()
        End With

        Return myDb.Data.dDataSet.Tables(0).Rows(0)("TeamID")

    End Function


    ''' <summary>
    ''' Val reads the leading number from PlayerID, so "12" and "12abc" both query player 12 and
    ''' "abc" queries player 0. The first matching team name comes back, or "" when there is none.
    ''' </summary>
    Public Function Get_Team_Name(ByVal ServerID As Integer, ByVal PlayerID As String) As String

        With myDb
            .SQL = "SELECT Teams.TeamName "
            .SQL &= "FROM Teams INNER JOIN Members ON (Teams.TeamID = Members.MemberTeamID) "
            .SQL &= "WHERE (((Members.MemberPlayerID)=" & Val(PlayerID).ToString & ") AND ((Members.MemberServerID)=" & ServerID.ToString() & "));"
            .ExecSQL()
        End With
        Try
            Return myDb.Data.dDataSet.Tables(0).Rows(0)("TeamName")
        Catch

            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Val parses TeamID as in Get_Team_Name. The join with Members means a team with no member on
    ''' that server gives "".
    ''' </summary>
    Public Function Get_Team_Name_by_TeamID(ByVal ServerID As Integer, ByVal TeamID As String) As String

        With myDb
            .SQL = "SELECT Teams.TeamName "
            .SQL &= "FROM Teams INNER JOIN Members ON (Teams.TeamID = Members.MemberTeamID) "
            .SQL &= "WHERE (((Members.MemberTeamID)=" & Val(TeamID).ToString & ") AND ((Members.MemberServerID)=" & ServerID.ToString() & "));"
            .ExecSQL()
        End With
        Try
            Return myDb.Data.dDataSet.Tables(0).Rows(0)("TeamName")
        Catch

            Return ""
        End Try

    End Function


    ''' <summary>
    ''' The team must have at least one member on the server to be found. A name that matches
    ''' several teams there gives the first ID, and no match gives "".
    ''' </summary>
    Public Function Get_Team_ID(ByVal ServerID As Integer, ByVal TeamName As String) As String
        With myDb
            .SQL = "SELECT Teams.TeamID "
            .SQL &= "FROM Teams INNER JOIN Members ON (Teams.TeamID = Members.MemberTeamID) "
            .SQL &= "WHERE ((Members.MemberServerID)=" & ServerID.ToString & ") AND ((TeamName=""" & Escape(TeamName) & """));"
            .ExecSQL()
        End With
        Try
            Return myDb.Data.dDataSet.Tables(0).Rows(0)("TeamID")
        Catch

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the first team the player belongs to on that server, or "" when the player has no
    ''' membership there.
    ''' </summary>
    Public Function Get_Team_ID_by_PlayerID(ByVal ServerID As Integer, ByVal PlayerID As Integer) As String
        With myDb
            .SQL = "SELECT Members.MemberTeamID "
            .SQL &= "FROM Members "
            .SQL &= "WHERE (((Members.MemberPlayerID)=" & PlayerID.ToString & ") AND ((Members.MemberServerID)=" & ServerID.ToString & "));"
            .ExecSQL()
        End With
        Try
            Return myDb.Data.dDataSet.Tables(0).Rows(0)("MemberTeamID")
        Catch

            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Reads the password by TeamID alone and returns "" when the team does not exist.
    ''' </summary>
    Public Function Get_Team_Password(ByVal ServerID As Integer, ByVal TeamID As Integer) As String
        With myDb
            .SQL = "SELECT TeamPassword "
            .SQL &= "FROM Teams "
            .SQL &= "WHERE (TeamID=" & TeamID.ToString & ");"
            .ExecSQL()
        End With

        Try
            Return myDb.Data.dDataSet.Tables(0).Rows(0)("TeamPassword")
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns every column of the team row. Unlike the other Get_Team overload, it needs no
    ''' membership or ranking row.
    ''' </summary>
    Public Function Get_Team(ByVal TeamID As Integer) As DataSet

        With myDb
            .SQL = "SELECT * "
            .SQL &= "FROM Teams "
            .SQL &= "WHERE (TeamID=" & TeamID.ToString & ");"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' The subquery collects the player's team IDs on the server. The outer query then returns one
    ''' row for each member of those teams, with the team and ranking details repeated on every row.
    ''' A team missing a ranking row for the server is left out.
    ''' </summary>
    Public Function Get_Team(ByVal ServerID As Integer, ByVal PlayerID As Integer) As DataSet

        With myDb
            .SQL = "SELECT T.TeamName, T.TeamTag, T.TeamCaptain, T.TeamNotes, P.PlayerNick, P.PlayerNotes, R.RankingTeamID "
            .SQL &= "FROM Members AS M, Servers AS S, Rankings AS R, Teams AS T, Players AS P "
            .SQL &= "WHERE M.MemberPlayerID = P.PlayerID "
            .SQL &= "AND    M.MemberTeamID = T.TeamID "
            .SQL &= "AND    M.MemberTeamID = R.RankingTeamID "
            .SQL &= "AND    M.MemberServerID = S.ServerID "
            .SQL &= "AND    M.MemberServerID = R.RankingServerID "
            .SQL &= "AND    M.MemberServerID = " & ServerID.ToString & " "
            .SQL &= "AND    M.MemberTeamID IN (SELECT MemberTeamID "
            .SQL &= "                            FROM   Members "
            .SQL &= "                            WHERE  MemberPlayerID = " & PlayerID.ToString & " "
            .SQL &= "                            AND    MemberServerID = " & ServerID.ToString & "); "

            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' Same shape as the PlayerID overload, but the subquery keeps only the given team, so the
    ''' result has one row per member of that team on the server.
    ''' </summary>
    Public Function Get_Team_by_TeamID(ByVal ServerID As Integer, ByVal TeamID As Integer) As DataSet

        With myDb
            .SQL = "SELECT T.TeamName, T.TeamTag, T.TeamCaptain, T.TeamNotes, P.PlayerNick, P.PlayerNotes, R.RankingTeamID "
            .SQL &= "FROM Members AS M, Servers AS S, Rankings AS R, Teams AS T, Players AS P "
            .SQL &= "WHERE M.MemberPlayerID = P.PlayerID "
            .SQL &= "AND    M.MemberTeamID = T.TeamID "
            .SQL &= "AND    M.MemberTeamID = R.RankingTeamID "
            .SQL &= "AND    M.MemberServerID = S.ServerID "
            .SQL &= "AND    M.MemberServerID = R.RankingServerID "
            .SQL &= "AND    M.MemberServerID = " & ServerID.ToString & " "
            .SQL &= "AND    M.MemberTeamID IN (SELECT MemberTeamID "
            .SQL &= "                            FROM   Members "
            .SQL &= "                            WHERE  MemberTeamID = " & TeamID.ToString & " "
            .SQL &= "                            AND    MemberServerID = " & ServerID.ToString & "); "

            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' Matches the team by name, not by ID, so two teams with the same name on one server have
    ''' their members merged in one list.
    ''' </summary>
    Public Function Get_Team_Members_Detailed(ByVal ServerID As Integer, ByVal TeamName As String) As DataSet
        With myDb
            .SQL = "SELECT Players.PlayerID, Players.PlayerNick "
            .SQL &= "FROM Teams INNER JOIN (Players INNER JOIN Members ON Players.PlayerID = Members.MemberPlayerID) ON (Teams.TeamID = Members.MemberTeamID) "
            .SQL &= "WHERE (((Members.MemberServerID)=" & ServerID.ToString & ") AND ((Teams.TeamName)=""" & Escape(TeamName) & """));"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' Inserts the membership, counts the team's members, reads the server's player count, and sets
    ''' the team to "Free" once the roster is full. The count runs after the insert, so it includes
    ''' the new player.
    ''' </summary>
    Public Function Join_Team(ByVal ServerID As Integer, ByVal TeamID As Integer, ByVal PlayerID As Integer) As Boolean

        With myDb
            .SQL = "INSERT INTO Members ( MemberTeamID, MemberPlayerID, MemberServerID ) "
            .SQL &= "VALUES (" & TeamID.ToString & ", " & PlayerID.ToString & ", " & ServerID.ToString & ");"
            .ExecSQL()
        End With


        ' Set the team status to ready when they get enough players
        Dim iNumMembers, iNumPlayers As Integer

        With myDb
            .SQL = "SELECT Members.MemberTeamID, Members.MemberPlayerID "
            .SQL &= "FROM Members "
            .SQL &= "WHERE (MemberTeamID=" & TeamID.ToString & ");"
            .ExecSQL()
        End With

        With myDb.Data
            ' The count filters on TeamID only, so memberships of the same team ID on other
            ' servers count too.
            iNumMembers = .dDataSet.Tables(0).Rows.Count
        End With

        With myDb
            .SQL = "SELECT SeverNumberofPlayers "
            .SQL &= "FROM Servers "
            .SQL &= "WHERE (ServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With

        With myDb.Data
            ' If the server row is missing, Rows(0) throws here. The new membership has already
            ' been inserted by then.
            iNumPlayers = .dDataSet.Tables(0).Rows(0)("SeverNumberofPlayers")
        End With

        ' With a player count of 4, the fourth member gives 4 > 3 and the team becomes "Free",
        ' while the third gives 3 > 3, which is false. Any later join sets "Free" again.
        If iNumMembers > (iNumPlayers - 1) Then
            With myDb
                .SQL = "UPDATE Teams "
                .SQL &= "SET TeamStatus=""Free"" "
                .SQL &= "WHERE (TeamID=" & TeamID.ToString & ");"
                .ExecSQL()
            End With

        End If

        Return True

    End Function

    'Players


    Public Function Add_Player(ByVal ServerID As Integer, ByVal PlayerNick As String, ByVal PlayerName As String, ByVal PlayerPassword As String, ByVal PlayerNotes As String, ByVal PlayerICQ As String, ByVal PlayerURL As String) As Integer

        ' Inserts the player and then reads back the new ID by nick and password. If another
        ' player already has the same pair, the first row returned supplies the ID.
        With myDb
            .SQL = "INSERT INTO Players ( PlayerNick, PlayerName, PlayerNotes, PlayerICQ, PlayerURL, PlayerPassword ) "
            .SQL &= "VALUES (""" & Escape(PlayerNick) & """, """ & Escape(PlayerName) & """, """ & Escape(PlayerNotes) & """, """ & Escape(PlayerICQ) & """, """ & Escape(PlayerURL) & """, """ & Escape(PlayerPassword) & """);"
            .ExecSQL()
        End With

        ' Get_Player_ID returns a String, which is converted to Integer on assignment.
        Dim iPlayerID As Integer = Get_Player_ID(ServerID, PlayerNick, PlayerPassword)

        Return iPlayerID

    End Function

    ''' <summary>
    ''' Loads every player row and then edits the one found by primary key, so PlayerName and
    ''' PlayerNotes keep their stored values.
    ''' </summary>
    Public Function Update_Player(ByVal PlayerID As Integer, ByVal PlayerNick As String, ByVal PlayerPassword As String, ByVal PlayerICQ As String, ByVal PlayerURL As String) As Boolean
        ' Save sends the changed row through the command builder, with its values as parameters.
        With myDb
            .SQL = "SELECT * FROM Players;"
            .ExecSQL()
            ' Rows.Find searches on the table's primary key, so the filled Players table must have
            ' one on PlayerID. Find returns Nothing when no row has that ID.
            Dim Player As DataRow = .Data.dDataSet.Tables(0).Rows.Find(PlayerID)
            Player("PlayerNick") = PlayerNick
            Player("PlayerPassword") = PlayerPassword
            Player("PlayerICQ") = PlayerICQ
            Player("PlayerURL") = PlayerURL
            .Save()
        End With
        Return True

    End Function

    ''' <summary>
    ''' Returns the player only if they have a membership on that server, giving one row per such
    ''' membership.
    ''' </summary>
    Public Function Get_Player(ByVal ServerID As Integer, ByVal PlayerID As Integer) As DataSet

        With myDb
            .SQL = "SELECT Players.PlayerID, Players.PlayerNick, Players.PlayerName, Players.PlayerNotes, Players.PlayerICQ, Players.PlayerURL, Servers.ServerID "
            .SQL &= "FROM (Players INNER JOIN Members ON Players.PlayerID = Members.MemberPlayerID) INNER JOIN Servers ON Members.MemberServerID = Servers.ServerID "
            .SQL &= "WHERE (((Players.PlayerID)=" & PlayerID.ToString & ") AND ((Servers.ServerID)=" & ServerID.ToString & "));"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet


    End Function

    ''' <summary>
    ''' Reads the player's nick by ID on any server. With no such player, Rows(0) throws to the
    ''' caller.
    ''' </summary>
    Public Function Get_Player_Name_by_PlayerID(ByVal ServerID As Integer, ByVal PlayerID As Integer) As String

        With myDb
            .SQL = "SELECT Players.PlayerNick "
            .SQL &= "FROM Players "
            .SQL &= "WHERE ((Players.PlayerID)=" & PlayerID.ToString & ");"
            .ExecSQL()
        End With

        With myDb.Data

            Return .dDataSet.Tables(0).Rows(0)("PlayerNick")
        End With

    End Function

    ''' <summary>
    ''' Players with memberships in several teams on the server appear once per membership.
    ''' </summary>
    Public Function Get_All_Players(ByVal ServerID As Integer) As DataSet

        With myDb
            .SQL = "SELECT Players.PlayerID, Players.PlayerNick, Players.PlayerName, Players.PlayerNotes, Players.PlayerICQ, Players.PlayerURL, Servers.ServerID "
            .SQL &= "FROM (Players INNER JOIN Members ON Players.PlayerID = Members.MemberPlayerID) INNER JOIN Servers ON Members.MemberServerID = Servers.ServerID "
            .SQL &= "WHERE ((Servers.ServerID)=" & ServerID.ToString & ");"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet


    End Function

    ''' <summary>
    ''' The query and the read share one Try, so a failing query, a missing row or a null ID all
    ''' return "". Check_Login relies on that "" to reject bad credentials.
    ''' </summary>
    Public Function Get_Player_ID(ByVal ServerID As Integer, ByVal PlayerNick As String, ByVal PlayerPassword As String) As String

        Try
            With myDb
                .SQL = "SELECT PlayerID "
                .SQL &= "FROM Players "
                .SQL &= "WHERE ((Players.PlayerNick=""" & Escape(PlayerNick) & """) AND (Players.PlayerPassword=""" & Escape(PlayerPassword) & """));"
                .ExecSQL()
            End With

            With myDb.Data
                Return .dDataSet.Tables(0).Rows(0)("PlayerID")
            End With

        Catch
            Return ""
        End Try

    End Function

    'Servers 
    Public Function Add_Server(ByVal ServerID As Integer, ByVal ServerName As String, ByVal ServerPort As Integer, ByVal ServerNumberofPlayers As Integer) As Boolean

        ' New servers start with these fixed defaults: the admin password "admin", a
        ' time-to-respond of 45 and a time-to-play of 10. Set_Server_Admin_Password,
        ' Set_Server_TTR and Set_Server_TTP change them later.
        Dim sPwd As String = "admin"
        Dim iTimeToRespond As Integer = 45
        Dim iTimeToPlay As Integer = 10

        With myDb
            .SQL = "INSERT INTO Servers ( ServerID, ServerName, ServerPort, SeverNumberofPlayers, ServerPassword, ServerTTR, ServerTTP ) "
            ' The caller supplies the server ID. Every value, numbers included, is written between
            ' double quotes.
            .SQL &= "VALUES (""" & ServerID.ToString & """, """ & Escape(ServerName) & """, """ & ServerPort.ToString & """, """ & ServerNumberofPlayers.ToString & """, """ & sPwd & """, """ & iTimeToRespond.ToString & """, """ & iTimeToPlay.ToString & """);"
            .ExecSQL()
        End With


        Return True

    End Function

    ''' <summary>
    ''' Lists every server with its ID, name and port, in no set order.
    ''' </summary>
    Public Function Get_Server_List() As DataSet

        With myDb
            .SQL = "SELECT [ServerID], [ServerName], [ServerPort] "
            .SQL &= "FROM Servers;"
            .ExecSQL()
        End With
        Return myDb.Data.dDataSet

    End Function

    ''' <summary>
    ''' Reads the whole server row and takes ServerTheme from it. A missing server, or a null theme
    ''' that fails the String conversion, gives "".
    ''' </summary>
    Public Function Get_Theme_Directory(ByVal ServerID As Integer) As String

        With myDb
            .SQL = "SELECT * "
            .SQL &= "FROM Servers "
            .SQL &= "WHERE (ServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With

        Try


            With myDb.Data
                Return .dDataSet.Tables(0).Rows(0)("ServerTheme")
            End With
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Writes the theme directory text as given, after escaping it, for that server only.
    ''' </summary>
    Public Function Set_Theme_Directory(ByVal ServerID As Integer, ByVal Theme_Directory As String) As Boolean

        With myDb
            .SQL = "UPDATE Servers "
            .SQL &= "SET ServerTheme=""" & Escape(Theme_Directory) & """ "
            .SQL &= "WHERE (ServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With
        Return True

    End Function


    ''' <summary>
    ''' A name of "admin" is checked against the server's admin password. Any other name, or "admin"
    ''' with the wrong password, falls through to the player check by nick and password. The player
    ''' check does not look at which server the player belongs to.
    ''' </summary>
    Public Function Check_Login(ByVal ServerID As Integer, ByVal Name As String, ByVal Pass As String) As Boolean

        ' And does not short-circuit, so the admin password is fetched even when the name is not
        ' "admin". When that lookup gives Nothing, Pass.Equals(Nothing) is False.
        If Name.Equals("admin") And Pass.Equals(Get_Server_Admin_Password(ServerID)) Then
            Return True
        Else
            ' Get_Player_ID returns "" when no player matches, so any other value means the nick
            ' and password pair exists.
            If Not Get_Player_ID(ServerID, Name, Pass).Equals("") Then
                Return True
            End If
        End If


        Return False
    End Function

    ''' <summary>
    ''' Removes the server's messages, teams, memberships, rankings, rounds, news and links, and
    ''' finally the server row itself. The order matters because the message and team deletes find
    ''' their rows by joining through Members. Deleting Members first would leave those joins with
    ''' nothing to match.
    ''' </summary>
    Public Function Delete_Server(ByVal ServerID As Integer) As Boolean

        With myDb
            ' Only messages sent by a team with a membership on this server are removed. Messages
            ' such a team received from teams elsewhere are kept.
            .SQL = "DELETE Messages.* "
            .SQL &= "FROM (Teams INNER JOIN Members ON (Teams.TeamID = Members.MemberTeamID)) INNER JOIN Messages ON Teams.TeamID = Messages.MessageTeamSend "
            .SQL &= "WHERE (MemberServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With

        With myDb
            ' This delete still needs the Members rows, which are removed in the next step.
            .SQL = "DELETE Teams.* "
            .SQL &= "FROM Teams INNER JOIN Members ON (Teams.TeamID = Members.MemberTeamID) "
            .SQL &= "WHERE (MemberServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With

        With myDb
            .SQL = "DELETE * "
            .SQL &= "FROM Members "
            .SQL &= "WHERE (MemberServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With

        With myDb
            .SQL = "DELETE * "
            .SQL &= "FROM Rankings "
            .SQL &= "WHERE (RankingServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With

        With myDb
            .SQL = "DELETE * "
            .SQL &= "FROM Rounds "
            .SQL &= "WHERE (RoundServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With

        With myDb
            .SQL = "DELETE * "
            .SQL &= "FROM News "
            .SQL &= "WHERE (NewsServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With

        With myDb
            .SQL = "DELETE * "
            .SQL &= "FROM Links "
            .SQL &= "WHERE (LinkServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With

        ' The server row goes last, after everything that refers to it by ServerID.
        With myDb
            .SQL = "DELETE * "
            .SQL &= "FROM Servers "
            .SQL &= "WHERE (ServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With
        Return True

    End Function

    ' Admin related code

    Public Function Get_Server_Admin_Password(ByVal ServerID As Integer) As String
        ' Get server admin password
        With myDb
            .SQL = "SELECT ServerPassword "
            .SQL &= "FROM Servers "
            .SQL &= "WHERE (ServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With

        Try
            ' Check_Login compares the typed password with this value, so for a missing server no
            ' admin login can succeed.
            Return myDb.Data.dDataSet.Tables(0).Rows(0)("ServerPassword")
        Catch
            ' No server, or no password: no admin password matches Nothing, not even "".
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Stores the new admin password as escaped text between double quotes. Check_Login compares it
    ''' with the typed password as it is, case-sensitively.
    ''' </summary>
    Public Function Set_Server_Admin_Password(ByVal ServerID As Integer, ByVal ServerPassword As String) As Boolean

        With myDb
            .SQL = "UPDATE Servers "
            .SQL &= "SET ServerPassword=""" & Escape(ServerPassword) & """ "
            .SQL &= "WHERE (ServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With
        Return True

    End Function

    ''' <summary>
    ''' Returns the stored time-to-respond, "0" when the server or value is missing, and 45 for a
    ''' server made by Add_Server and never changed.
    ''' </summary>
    Public Function Get_Server_TTR(ByVal ServerID As Integer) As String
        ' Get Servers Time to Respond To challenges
        With myDb
            .SQL = "SELECT ServerTTR "
            .SQL &= "FROM Servers "
            .SQL &= "WHERE (ServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With

        Try
            Return myDb.Data.dDataSet.Tables(0).Rows(0)("ServerTTR")
        Catch
            Return "0"
        End Try


    End Function

    ''' <summary>
    ''' The Integer is written between double quotes, the same way Add_Server writes it.
    ''' </summary>
    Public Function Set_Server_TTR(ByVal ServerID As Integer, ByVal ServerTTR As Integer) As Boolean
        ' Set Server Time to respond to challenges
        With myDb
            .SQL = "UPDATE Servers "
            .SQL &= "SET ServerTTR=""" & ServerTTR.ToString & """ "
            .SQL &= "WHERE (ServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With
        Return True

    End Function

    ''' <summary>
    ''' Returns the stored time-to-play, or "0" when the server row or value is missing.
    ''' Add_Server's default is 10.
    ''' </summary>
    Public Function Get_Server_TTP(ByVal ServerID As Integer) As String
        ' Get Server Time to Play challenges
        With myDb
            .SQL = "SELECT ServerTTP "
            .SQL &= "FROM Servers "
            .SQL &= "WHERE (ServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With

        Try
            Return myDb.Data.dDataSet.Tables(0).Rows(0)("ServerTTP")

        Catch
            Return "0"
        End Try

    End Function

    ''' <summary>
    ''' Writes the value between double quotes as Set_Server_TTR does, and returns True whether or
    ''' not a server row matched.
    ''' </summary>
    Public Function Set_Server_TTP(ByVal ServerID As Integer, ByVal ServerTTP As Integer) As Boolean
        ' Set Server Time to Play for challenges
        With myDb
            .SQL = "UPDATE Servers "
            .SQL &= "SET ServerTTP=""" & ServerTTP.ToString & """ "
            .SQL &= "WHERE (ServerID=" & ServerID.ToString & ");"
            .ExecSQL()
        End With
        Return True

    End Function


End Class
