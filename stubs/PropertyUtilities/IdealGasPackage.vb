' Stand-in for the physical-property package that callers hand to SizingCorrelation: only the
' members that the library and its example call, with an ideal gas of constant cp behind them.
''' <summary>
''' Ideal gas with constant cp. Enthalpy and entropy are zero at 298.15 K and 101325 Pa:
''' h = cp (T − Tref), s = cp ln(T / Tref) − R ln(P / Pref) and ρ = P / (R T).
''' </summary>
Public Class IdealGasPackage
    Implements IPhysicalPropertyPackage

    Const Tref As Double = 298.15
    Const Pref As Double = 101325

    Private ReadOnly R As Double
    Private ReadOnly cp As Double

    ''' <param name="R">Specific gas constant, J/(kg K).</param>
    ''' <param name="cp">Specific heat at constant pressure, J/(kg K).</param>
    Public Sub New(R As Double, cp As Double)
        Me.R = R
        Me.cp = cp
    End Sub

    Public Sub FlashStream(strm As IFlowStream, flash As FlashType, first As Double, second As Double) Implements IPhysicalPropertyPackage.FlashStream
        Dim T As Double = second

        ' PS solves the entropy equation for T.
        If flash = FlashType.PS Then T = Tref * Math.Exp((second + R * Math.Log(first / Pref)) / cp)

        Dim ph As Phase = strm.GetPhaseByID(PhaseId.MIXED)
        ph.Enthalpy = cp * (T - Tref)
        ph.Entropy = cp * Math.Log(T / Tref) - R * Math.Log(first / Pref)
        ph.Density = first / (R * T)
    End Sub
End Class
