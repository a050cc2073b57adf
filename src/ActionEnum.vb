''' <summary>
''' Holds two selectable actions with fixed values: a closing action (0) or a warning (1).
''' </summary>
Public Enum ActionEnum
    CloseClaude = 0
    ShowWarning = 1
End Enum
