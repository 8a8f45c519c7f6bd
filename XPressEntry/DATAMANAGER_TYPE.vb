''' <summary>
''' Numeric codes for data manager kinds. Each value is set explicitly, so codes that are stored or
''' sent elsewhere keep their meaning, and 5 is left unassigned.
''' </summary>
Public Enum DATAMANAGER_TYPE As Integer 'must match the enumeration
    NONE = 0
    ONGUARD = 1
    CCURE_9000 = 2
    CCURE_800 = 3
    HONEYWELL_EBI = 4
    ACCESS_NSITE = 6
    GALAXY = 7
    JCI_P2000 = 8
    IDENTICARD = 9
    BOSCH_ACE = 10
    SQL_IMPORT = 11
    AMAG = 12
    INVIXIUM = 13
    CCURE_9000_SQL = 14
    KANTECH = 15
    GENETEC = 16
    PROWATCH_DTU = 17
    ICPAM = 18
    RS2 = 19
    BRIVO = 20
    SIPASS = 21
    VELOCITY = 22
    SAMPLE = 99
End Enum
