Option Strict On
Option Explicit On


Friend Enum DebugIndent
    None = 0
    Indent = 1
    Outdent = 2
    ResetIndent = 3
End Enum

Public Enum DebugMode
    Off = 0
    ''' <summary>
    ''' Errors are logged whenever logging is on.
    ''' </summary>
    [Error] = 1
    Normal = 5
    Maximum = 10
    ''' <summary>
    ''' AdHocDisable 1000 sorts above Maximum 10 when levels are compared by value.
    ''' </summary>
    AdHocDisable = 1000
End Enum
