''' <summary>
''' Five logging severities numbered 0 to 4 in declared order, Debug lowest.
''' </summary>
Public Enum LogLevel
    Debug
    Highlight
    Info
    Warning
    [Error]
End Enum
