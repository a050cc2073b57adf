''' <summary>
''' Selects one of two checking modes, by IP (0) or by country (1).
''' </summary>
Public Enum CheckModeEnum
    ByIP = 0
    ByCountry = 1
End Enum
