''' <summary>
''' Integer codes for player errors and playback states, plus a choice between the two player
''' backends.
''' </summary>
Public Enum enumPlayerErrorCode As Integer
    ERR_NO_ERROR = 0
    ERR_FILE_DOES_NOT_EXIST = 1
    ERR_INVALID_FORMAT = 2
    ERR_EXCEPTION = 3
End Enum


Public Enum enumPlayerState As Integer
    STATE_NONE = 0
    STATE_ERROR = 1
    STATE_SEARCHING = 2
    STATE_CONNECTION = 3
    STATE_BUFFERING = 4
    STATE_PLAYING = 5
    STATE_PAUSED = 6
    STATE_STOPPED = 7
End Enum

''' <summary>
''' Without modifiers, this enum is Friend and Integer-based.
''' </summary>
Enum enumPlayerType
    PLAYER_ZPLAY = 0
    PLAYER_WMP = 1
End Enum
