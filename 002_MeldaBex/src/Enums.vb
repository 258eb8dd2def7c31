''' <summary>
''' Level lists seven logging levels from Fatal (0) to Junk (6), declared identically at the root
''' and inside the MeldaBex namespace. SystemTypeFtp numbers FTP server system types from 0 to 17.
''' enuSortOrder pairs each sort key with an ascending even value and the descending value one
''' higher.
''' </summary>
Public Enum Level
    Fatal
    [Error]
    Audit
    Warning
    Messages
    Noise
    Junk
End Enum 'Level
Namespace MeldaBex
Public Enum Level
    Fatal
    [Error]
    Audit
    Warning
    Messages
    Noise
    Junk
End Enum 'Level
End Namespace
Public Enum SystemTypeFtp
    FTP_Unknown = 0
    FTP_Unix = 1
    FTP_Clix = 2
    FTP_WindowsNT = 3
    FTP_Ibm_Mvs = 4
    FTP_Qvt = 5
    FTP_Ncsa = 6
    FTP_Chamaleon = 7
    FTP_Multinet = 8
    FTP_Vms_Ucx = 9
    FTP_UnixBsd199103 = 10
    FTP_UnixOSF1 = 11
    FTP_UnixBsd44 = 12
    FTP_ServU = 13
    FTP_UnixBsd199306 = 14
    FTP_SunOS = 15
    FTP_GuildFTP = 16
    FTP_Nothing = 17

End Enum

Public Enum enuSortOrder
    FileDateAsc = 0
    FileDateDesc = 1
    LengthAsc = 2
    LengthDesc = 3
    NameAsc = 4
    NameDesc = 5
    AttribAsc = 6
    AttribDesc = 7
    DirAsc = 8
    DirDesc = 9
    MonthAsc = 10
    MonthDesc = 11
    DayAsc = 12
    DayDesc = 13
    TimeAsc = 14
    TimeDesc = 15
    YearAsc = 16
    YearDesc = 17
End Enum
