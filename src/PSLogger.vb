''' <summary>
''' An enumeration of PSDebug Modes
''' </summary>
Public Enum DebugMode
    ''' <summary>
    ''' The values rise from Off to Maximum, with Normal in between.
    ''' </summary>
    Off = 0
    Normal = 5
    Maximum = 10
End Enum

''' <summary>
''' An enumeration of PSDebug Indent types
''' </summary>
Public Enum DebugIndent
    None = 0
    Indent = 1
    Outdent = 2
    ResetIndent = 3
End Enum
