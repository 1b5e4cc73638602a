' Stand-in for the physical-property package that callers hand to SizingCorrelation: only the
' members that the library and its example call, with an ideal gas of constant cp behind them.
''' <summary>Enumerates the phases that a stream is asked for.</summary>
Public Enum PhaseId
    ''' <summary>All phases together.</summary>
    MIXED
End Enum
