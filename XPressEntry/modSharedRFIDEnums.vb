Public Module modSharedRFIDEnums
    Enum EDI_SETTINGS
        TIME

        ''' <summary>
        ''' Span value in seconds
        ''' </summary>
        SPAN

        ENTRY
    End Enum


    Public Enum TREND_EVALUATION_METHOD
        NONE = -1
        CENTER_OF_MASS = 0
        SMOOTHING = 1
        HIGH_SEQUENCE = 2
    End Enum
    Enum RFID_LOG_LEVEL
        ERROR_ONLY

        'log nomral server messages
        INFORMATION

        'log every little change
        DEBUG
        LOW_LEVEL
    End Enum

    Enum ERROR_STATES
        ACTIVE
        READER_DISCONNECTED
    End Enum

End Module
