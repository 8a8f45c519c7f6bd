' IMPORTANT - this <Ralvaria.Logging> Namespace is shared with Xpress Server
' and Top level Namespace must remain identical.
Public Enum LOG_TYPE
    ''' <summary>
    ''' Stored in server_logs.type; only ERROR entries are inserted unacknowledged.
    ''' </summary>
    [ERROR] = 1
    WARNING = 2
    INFO = 4
End Enum
