' Stand-in for the physical-property package that callers hand to SizingCorrelation: only the
' members that the library and its example call, with an ideal gas of constant cp behind them.
''' <summary>A single-phase stream: every PhaseId gives its one phase.</summary>
Public Class FlowStream
    Implements IFlowStream

    Private ReadOnly Mixed As New Phase

    Public Function GetPhaseByID(id As PhaseId) As Phase Implements IFlowStream.GetPhaseByID
        Return Mixed
    End Function
End Class
