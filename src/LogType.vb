''' <summary>
''' The colours cLog.StatusLog takes, under the names Ebay and Utilities pass.
''' </summary>
Public Enum LogType
    Normal = cLog.colorNormal
    Warning = cLog.colorWarning
End Enum
