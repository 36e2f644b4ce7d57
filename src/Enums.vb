''' <summary>
''' Enumerations for database kind, era-name text style and operating state; DatabaseKind.None is
''' Int32's minimum value.
''' </summary>
Public Enum DatabaseKind
    None = &H80000000
    SqlServer = 0
    MdbJet = 1
    MdbJetDouble = 2
End Enum
Public Enum EraNameTextKind
    NORMAL = 0
    ONE_CHAR = 1
    UPPER = 10
    LOWER = 11
    NUMBER = 20
End Enum
Public Enum DatabaseOperateState As Integer
    AliveMain = 1
    AliveSub = 2
    Normal = 3
End Enum
