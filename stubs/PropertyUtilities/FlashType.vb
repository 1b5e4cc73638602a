' Stand-in for the physical-property package that callers hand to SizingCorrelation: only the
' members that the library and its example call, with an ideal gas of constant cp behind them.
''' <summary>Enumerates the pairs of state variables that a flash is given, pressure first.</summary>
Public Enum FlashType
    ''' <summary>Pressure (Pa) and entropy (J/(kg K)).</summary>
    PS
    ''' <summary>Pressure (Pa) and temperature (K).</summary>
    PT
End Enum
