''' <summary>
''' Fixed numeric codes for start modes and database kinds, each starting at zero.
''' </summary>
Public Enum StartType
    Tray = 0
    Form = 1
    Service = 2
End Enum
Public Enum DatabaseMode
    SQLServer = 0
    Access = 1
    Oracle = 2
    DB2 = 3
End Enum
