CREATE TABLE Servers (
    ServerID INTEGER PRIMARY KEY,
    ServerName TEXT,
    ServerPort TEXT,
    SeverNumberofPlayers INTEGER,
    ServerPassword TEXT,
    ServerTTR INTEGER,
    ServerTTP INTEGER,
    ServerTheme TEXT DEFAULT 'default.theme'
);
CREATE TABLE Players (
    PlayerID INTEGER PRIMARY KEY AUTOINCREMENT,
    PlayerNick TEXT,
    PlayerName TEXT,
    PlayerPassword TEXT,
    PlayerNotes TEXT,
    PlayerICQ TEXT,
    PlayerURL TEXT
);
CREATE TABLE Teams (
    TeamID INTEGER PRIMARY KEY AUTOINCREMENT,
    TeamName TEXT,
    TeamTag TEXT,
    TeamURL TEXT,
    TeamCaptain INTEGER,
    TeamNotes TEXT,
    TeamPassword TEXT,
    TeamStatus TEXT
);
CREATE TABLE Members (
    MemberTeamID INTEGER,
    MemberPlayerID INTEGER,
    MemberServerID INTEGER
);
CREATE TABLE Rankings (
    RankingServerID INTEGER,
    RankingTeamID INTEGER,
    RankingTeamScore INTEGER
);
CREATE TABLE Rounds (
    RoundID INTEGER PRIMARY KEY AUTOINCREMENT,
    RoundServerID INTEGER,
    RoundChallenger INTEGER,
    RoundDefender INTEGER,
    RoundGameServer TEXT,
    RoundTime TEXT,
    RoundClientPassword TEXT,
    RoundAdminPassword TEXT,
    RoundNotes TEXT,
    RoundStatus TEXT,
    RoundChallengerScore INTEGER,
    RoundDefenderScore INTEGER
);
CREATE TABLE Messages (
    MessageID INTEGER PRIMARY KEY AUTOINCREMENT,
    MessageText TEXT,
    MessageTeamReceive INTEGER,
    MessageTeamSend INTEGER,
    MessagePlayerSend INTEGER,
    MessageType INTEGER,
    MessageSentDateTime TEXT,
    MessageResponseRequiredDateTime TEXT,
    MessageResponseType INTEGER,
    MessageResponseText TEXT
);
CREATE TABLE News (
    NewsID INTEGER PRIMARY KEY AUTOINCREMENT,
    NewsServerID INTEGER,
    NewsHeading TEXT,
    NewsBody TEXT,
    NewsTimeDate TEXT
);
CREATE TABLE Links (
    LinkID INTEGER PRIMARY KEY AUTOINCREMENT,
    LinkServerID INTEGER,
    LinkName TEXT,
    LinkDescription TEXT,
    LinkURL TEXT
);
