' Stand-in for the physical-property package that callers hand to SizingCorrelation: only the
' members that the library and its example call, with an ideal gas of constant cp behind them.
''' <summary>Properties of one phase of a stream, in SI units; a flash sets them.</summary>
Public Class Phase
    ''' <summary>Specific enthalpy, J/kg.</summary>
    Public Property Enthalpy As Double?
    ''' <summary>Specific entropy, J/(kg K).</summary>
    Public Property Entropy As Double?
    ''' <summary>Density, kg/m³.</summary>
    Public Property Density As Double?
End Class
