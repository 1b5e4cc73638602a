' Stand-in for the physical-property package that callers hand to SizingCorrelation: only the
' members that the library and its example call, with an ideal gas of constant cp behind them.
''' <summary>A material stream whose phases a flash updates.</summary>
Public Interface IFlowStream
    Function GetPhaseByID(id As PhaseId) As Phase
End Interface
