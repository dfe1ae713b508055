' Message types and answers that the pages and Dbase share. The numbers are the ones stored in
' Messages.MessageType and Messages.MessageResponseType.
Public Class Clsglobals

    ''' <summary>
    ''' The hundreds digit groups the codes: 1xx for game state, 2xx for challenges and results, and
    ''' 3xx for teams.
    ''' </summary>
    Public Enum Message_Type
        game_paused = 101
        game_resumed = 102
        shutdown = 103
        Challenged_issued = 201
        Challenge_made = 202
        Challenge_accepted = 203
        Challenge_rejected = 204
        Result_sent = 205
        Result_accepted = 206
        Result_disputed = 207
        Result_dispute_resolved = 208
        Challenge_not_answered_reject = 209
        Result_not_answered_loose = 210
        Result_not_answered_accept = 211
        Team_created = 301
        Team_captain = 302
        Team_apply = 303
        Team_add = 304
        Team_kick = 305
    End Enum

    ''' <summary>
    ''' Accept and Decline have the same values, 1 and 2, as message_responses.
    ''' </summary>
    Public Enum Challenge
        Accept = 1
        Decline = 2
    End Enum

End Class

' An answer keeps the type of the message it answers.
Public Enum CodedMessage
    challenge_issued = Clsglobals.Message_Type.Challenged_issued
    challenged = Clsglobals.Message_Type.Challenge_made
    challenge_accepted = Clsglobals.Message_Type.Challenge_accepted
    challenge_declined = Clsglobals.Message_Type.Challenge_rejected
    result = Clsglobals.Message_Type.Result_sent
    ''' <summary>
    ''' result_entered takes the value of Challenge_accepted, 203, so it equals challenge_accepted
    ''' once the names are reduced to numbers.
    ''' </summary>
    result_entered = Clsglobals.Message_Type.Challenge_accepted
End Enum

''' <summary>
''' Six Message_Type values are repeated here under the same names.
''' </summary>
Public Enum message_ids
    Result_sent = Clsglobals.Message_Type.Result_sent
    Result_accepted = Clsglobals.Message_Type.Result_accepted
    Result_disputed = Clsglobals.Message_Type.Result_disputed
    Team_created = Clsglobals.Message_Type.Team_created
    Team_captain = Clsglobals.Message_Type.Team_captain
    Team_add = Clsglobals.Message_Type.Team_add
End Enum

''' <summary>
''' Zero marks a message that needs no answer.
''' </summary>
Public Enum message_responses
    No_Response_Needed = 0
    Accept = 1
    Decline = 2
End Enum
