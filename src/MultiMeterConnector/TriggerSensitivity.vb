''' <summary>
''' Two trigger sensitivity levels, with Normal stored as 0 and Low as 1.
''' </summary>
Public Enum TriggerSensitivity
    Normal = 0
    Low = 1
End Enum
