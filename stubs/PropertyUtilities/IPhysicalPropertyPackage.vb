' Stand-in for the physical-property package that callers hand to SizingCorrelation: only the
' members that the library and its example call, with an ideal gas of constant cp behind them.
''' <summary>Flashes a stream to the state that two variables fix.</summary>
Public Interface IPhysicalPropertyPackage
    ''' <summary>first is the pressure in Pa; second is the entropy for PS or the temperature for PT.</summary>
    Sub FlashStream(strm As IFlowStream, flash As FlashType, first As Double, second As Double)
End Interface
