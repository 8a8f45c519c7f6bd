''' <summary>
''' Enumerations naming data lists, log levels and data types. LISTS uses -1 for ALL and numbers
''' each concrete list 0 through 17 with no gaps.
''' </summary>
Public Enum LISTS
    ALL = -1
    ZONES = 0
    GROUPS = 1
    GROUPS_USERS = 2
    GROUPS_ZONES = 3
    USERS = 4
    BADGES = 5
    READERS = 6
    COMPANIES = 7
    DOORS = 8
    ACTIVITIES = 9
    PICTURES = 10
    USERS_LAST_ZONE = 11
    GROUPS_READERS = 12
    TIMEZONES = 13
    TIMEZONE_INTERVALS = 14
    FINGERPRINTS = 15
    BADGE_TYPES = 16
    WATCH_LISTS = 17
End Enum

''' <summary>
''' NONE is -1, and the other levels climb from CRITICAL at 0 to SQL at 3.
''' </summary>
Public Enum LOG_LEVEL
    NONE = -1
    CRITICAL = 0
    INFORMATION = 1
    DEBUG = 2
    SQL = 3
End Enum

''' <summary>
''' No member has an explicit value, so they number from 0 in declaration order, and inserting one
''' shifts every later value.
''' </summary>
Public Enum XPEDataTypes
    AlertData
    BadgeData
    BadgeActivityData
    BadgeTypeData
    CompanyData
    DoorData
    EventActivityData
    EventData
    EventsCompaniesData
    EventsGroupsData
    EventsUsersData
    EventsZonesData
    GroupData
    GroupReaderData
    GroupUserData
    GroupZoneData
    PictureData
    ReaderData
    TimezoneData
    TimezoneIntervalData
    UserData
    UserLastZoneData
    VisitorData
    WatchListData
    ZoneData
End Enum
