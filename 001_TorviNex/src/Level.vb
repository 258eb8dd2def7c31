''' <summary>
''' Log levels, numbered from Fatal (0) to Junk (6).
''' </summary>
Public Enum Level As Integer
    Fatal = 0
    [Error] = 1
    Audit = 2
    Warning = 3
    Messages = 4
    Noise = 5
    Junk = 6
End Enum
