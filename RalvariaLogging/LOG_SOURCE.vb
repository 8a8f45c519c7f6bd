''' <summary>
''' The source of the log message.  Primarily used to identify 
''' in Xpress Server what piece of code generated the log file entry.
''' IMPORTANT - this <Ralvaria.Logging> Namespace is shared with Xpress Server
''' and Top level Namespace must remain identical.
''' </summary>
Public Enum LOG_SOURCE
    ''' <summary>
    ''' Stored as an integer in server_logs.source, so existing values must not be renumbered.
    ''' </summary>
    UNKNOWN = -1
    DESKTOP_APPLICATION = 0
    SERVICE = 1
    HANDHELD_SERVER = 2
    RFID = 3
    DATA_MANAGER = 4
    XPRESS_REPORTS = 5
End Enum
