''' <summary>Enumerates the selectable equations used for pressure relief valve sizing of API 520.</summary>
Friend Enum ApiCalcType
    ''' <summary>
    ''' Negative, so it never collides with the supported equations numbered from zero.
    ''' </summary>
    Unsupported = -1
    SinglePhase = 0
    D21 = 1
    D22 = 2
    D23 = 3
    Steam = 4
End Enum
