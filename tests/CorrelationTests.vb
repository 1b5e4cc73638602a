''' <summary>
''' One test a public job of Correlation, then its branches and error paths. Expected values
''' come from the formulas and the table, worked out by hand.
''' </summary>
Public Class CorrelationTests
    Const Atm As Double = 1.013
    Const Empty As Double = -32767

    <Fact>
    Public Sub RelievingPressure_AddsTheAllowedOverpressure()
        Assert.Equal(12.013, Correlation.RelievingPressure(11.013, 1, 0, Atm), 9)
        ' One valve under 2.068 barg: fixed 0.2068. Several valves: 0.2757 under 1.724 barg,
        ' 16 % above. Any contingency: 21 %.
        Assert.Equal(1 + 0.2068 + Atm, Correlation.RelievingPressure(1 + Atm, 1, 0, Atm), 9)
        Assert.Equal(1 + 0.2757 + Atm, Correlation.RelievingPressure(1 + Atm, 2, 0, Atm), 9)
        Assert.Equal(11.6 + Atm, Correlation.RelievingPressure(11.013, 3, 0, Atm), 9)
        Assert.Equal(12.1 + Atm, Correlation.RelievingPressure(11.013, 1, 1, Atm), 9)
    End Sub

    <Fact>
    Public Sub CalculateMAWP_InvertsRelievingPressure()
        Assert.Equal(11.013, Correlation.CalculateMAWP(12.013, Atm, 1, 0), 9)
        For Each c In {(1.0, 1, 0), (1.0, 2, 0), (10.0, 2, 0), (10.0, 1, 1)}
            Dim relieving = Correlation.RelievingPressure(c.Item1 + Atm, c.Item2, c.Item3, Atm)
            Assert.Equal(c.Item1 + Atm, Correlation.CalculateMAWP(relieving, Atm, c.Item2, c.Item3), 9)
        Next
    End Sub

    <Fact>
    Public Sub AllowableBackpressure_FollowsTheValveType()
        Assert.Equal(4 + Atm, Correlation.AllowableBackpressure(0, 11.013, 1, 0, False, 0, 0, 0, 0, Atm), 9)
        Assert.Equal(1 + Atm, Correlation.AllowableBackpressure(1, 11.013, 1, 0, False, 0, 0, 0, 0, Atm), 9)
        Assert.Equal(11.013, Correlation.AllowableBackpressure(2, 11.013, 1, 0, False, 0, 0, 0, 0, Atm), 9)
        Assert.Equal(5.5065, Correlation.AllowableBackpressure(3, 11.013, 1, 0, False, 0, 0, 0, 0, Atm), 9)
    End Sub

    <Fact>
    Public Sub AllowableBackpressure_PipeWallLimit()
        ' 100 mm pipe, 5 mm wall, 20 °C: stress 18750 psi gives 0.85 × 18750 / 10.6 / 14.5037626
        ' bar above atmosphere.
        Assert.Equal(104.678358, Correlation.AllowableBackpressure(2, 200, 1, 0, True, 0, 100, 5, 20, Atm), 5)
        ' A limit above the valve's own ST gives ST, also when only the atmosphere lifts it
        ' above; no wall gives ST.
        Assert.Equal(104, Correlation.AllowableBackpressure(2, 104, 1, 0, True, 0, 100, 5, 20, Atm), 9)
        Assert.Equal(4 + Atm, Correlation.AllowableBackpressure(0, 11.013, 1, 0, True, 0, 100, 5, 20, Atm), 9)
        Assert.Equal(200, Correlation.AllowableBackpressure(2, 200, 1, 0, True, 0, 100, 0, 20, Atm), 9)
        ' At 700 °C the stress fit of material 0 is negative: no backpressure allowed.
        Assert.Equal(Atm, Correlation.AllowableBackpressure(2, 200, 1, 0, True, 0, 100, 5, 700, Atm), 9)
    End Sub

    <Fact>
    Public Sub BackPressureCorrectionFactor_VapourCurves()
        ' Gauge backpressure 4 over gauge set pressure 10: BAR = 0.4.
        Assert.Equal(0.869492, Correlation.BackPressureCorrectionFactor(11.013, 0, 1, 4 + Atm, 0, Atm, 0), 5)
        Assert.Equal(0.980694, Correlation.BackPressureCorrectionFactor(11.013, 0, 2, 4 + Atm, 0, Atm, 0), 5)
        Assert.Equal(1, Correlation.BackPressureCorrectionFactor(11.013, 0, 1, 4 + Atm, 0, Atm, 1))
        Assert.Equal(1, Correlation.BackPressureCorrectionFactor(11.013, 0, 1, 2 + Atm, 0, Atm, 0))
        ' BAR above 0.5 is taken as 0.5.
        Assert.Equal(0.687431, Correlation.BackPressureCorrectionFactor(11.013, 0, 1, 8 + Atm, 0, Atm, 0), 5)
        ' Older editions: the percent fit, and 1.105 − 0.35 BAR for a contingency.
        Assert.Equal(0.853451, Correlation.BackPressureCorrectionFactor(11.013, 0, 1, 4 + Atm, 0, Atm, 0, False, 1), 5)
        Assert.Equal(0.965, Correlation.BackPressureCorrectionFactor(11.013, 0, 1, 4 + Atm, 0, Atm, 1, False, 1), 9)
    End Sub

    <Fact>
    Public Sub BackPressureCorrectionFactor_LiquidTypesSentinelAndClamp()
        Assert.Equal(0.765062, Correlation.BackPressureCorrectionFactor(11.013, 0, 1, 4 + Atm, 0, Atm, 0, True), 6)
        ' At BAR = 0.16 the liquid line gives 1.0007, clamped to 1.
        Assert.Equal(1, Correlation.BackPressureCorrectionFactor(11.013, 0, 1, 1.6 + Atm, 0, Atm, 0, True))
        ' The sentinel as BackPr takes AllowPr.
        Assert.Equal(0.869492, Correlation.BackPressureCorrectionFactor(11.013, 0, 1, Empty, 4 + Atm, Atm, 0), 5)
        Assert.Equal(1, Correlation.BackPressureCorrectionFactor(11.013, 1, 1, 8 + Atm, 0, Atm, 0))
        Assert.Equal(1, Correlation.BackPressureCorrectionFactor(11.013, 2, 1, 8 + Atm, 0, Atm, 0))
        Assert.Equal(0, Correlation.BackPressureCorrectionFactor(Atm, 0, 1, 8 + Atm, 0, Atm, 0))
    End Sub

    <Fact>
    Public Sub ViscosityCorrectionFactor_IsClamped()
        Assert.Equal(0.997395, Correlation.ViscosityCorrectionFactor(100000), 6)
        Assert.Equal(0.29, Correlation.ViscosityCorrectionFactor(1))
        Assert.Equal(1, Correlation.ViscosityCorrectionFactor(1.0E+12))
    End Sub

    <Fact>
    Public Sub KshCalc_InterpolatesTheSteamTable()
        Assert.Equal(0.99, Correlation.KshCalc(350, 15), 9)
        ' Between 1000 and 1250 psia and 600 and 700 °F: 0.6 × 0.925 + 0.4 × 0.94.
        Assert.Equal(0.931, Correlation.KshCalc(650, 1100), 9)
        ' Outside the table the edge is read.
        Assert.Equal(0.62, Correlation.KshCalc(2000, 5000), 9)
        Assert.Equal(0.7, Correlation.KshCalc(2000, 1), 9)
    End Sub

    <Fact>
    Public Sub KnCalc_AppliesAbove1500()
        Assert.Equal(1, Correlation.KnCalc(1000))
        Assert.Equal(1.026884, Correlation.KnCalc(2000), 6)
    End Sub

    <Fact>
    Public Sub KpCalc_HasThreePieces()
        Assert.Equal(0.6, Correlation.KpCalc(5))
        Assert.Equal(0.818022, Correlation.KpCalc(16), 6)
        Assert.Equal(1.01802, Correlation.KpCalc(30), 5)
    End Sub

    <Fact>
    Public Sub KcCalc_ReducesForARuptureDisc()
        Assert.Equal(0.9, Correlation.KcCalc(True))
        Assert.Equal(1, Correlation.KcCalc(False))
    End Sub

    <Fact>
    Public Sub CriticalPressureRatio_SolvesTheOmegaEquation()
        Assert.Equal(Math.Exp(-0.5), Correlation.CriticalPressureRatio(1), 4)
        ' A negative omega takes the logarithm's argument below zero: the sentinel.
        Assert.Equal(Empty, Correlation.CriticalPressureRatio(-1))
    End Sub

    <Fact>
    Public Sub CPRSCLOW_AveragesAroundHalf()
        Assert.Equal(0.499975, Correlation.CPRSCLOW(0.5, 0.9), 6)
        Assert.Equal(0.710102, Correlation.CPRSCLOW(2, 0.9), 6)
        ' Capped at etas.
        Assert.Equal(0.55, Correlation.EtaCritical(1, 0.55), 9)
    End Sub

    <Fact>
    Public Sub MINIMA2_FindsTheChokedPressureThroughThePropertyPackage()
        ' k = 1004.5 / (1004.5 − 287) = 1.4: the flux peaks at (2 / 2.4)^3.5 ≈ 0.52828 of the inlet
        ' pressure, where it is P0 √(k / (R T0)) (2 / 2.4)^3 ≈ 1807.57 kg/(m² s).
        Dim ppkg As IPhysicalPropertyPackage = New IdealGasPackage(287, 1004.5)
        Dim strm As IFlowStream = New FlowStream()
        ppkg.FlashStream(strm, FlashType.PT, 1000000.0, 500)
        Dim s0 = strm.GetPhaseByID(PhaseId.MIXED).Entropy.Value
        Dim h0 = strm.GetPhaseByID(PhaseId.MIXED).Enthalpy.Value
        Dim XMin As Double, iter As Long

        Dim flux = Correlation.MINIMA2(ppkg, strm, 1000, 1000000.0, 0.000001, 100, XMin, s0, h0, iter, 0, 0)

        Assert.Equal(0.52828, XMin / 1000000.0, 4)
        Assert.Equal(-1807.57, flux, 1)
        Assert.Equal(-1807.57, Correlation.HemMassFlux(ppkg, strm, 528281.8, s0, h0), 1)
        ' Out of iterations: 0, XMin untouched, iter one past MAXITER.
        XMin = -1
        Assert.Equal(0, Correlation.MINIMA2(ppkg, strm, 1000, 1000000.0, 0.000001, 2, XMin, s0, h0, iter, 0, 0))
        Assert.Equal(-1, XMin)
        Assert.Equal(3, iter)
    End Sub

    <Fact>
    Public Sub EtagFunction_RootFromRootFinder()
        ' yg0 = 0.5, Alpha0 / k = 1 and Omega = 4: (1 − etag)² = 4 etag², so etag = 1/3.
        Dim etag = Correlation.RootFinder(Function(e) Correlation.EtagFunction(e, 1, 4, 1, 1, 0.5), 0.5, 0.01, 0.99)
        Assert.Equal(1 / 3, etag, 5)
    End Sub

    <Fact>
    Public Sub OrificeCodes_MapBothWays()
        Assert.Equal(0.785 / 1550, Correlation.OrificeAreaFromCode("API_H"), 12)
        Assert.Equal("API_H", Correlation.CodeFromOrificeArea(0.785 / 1550))
        Assert.Equal(Empty, Correlation.OrificeAreaFromCode("api_h"))
        Assert.Equal("NotDefined", Correlation.CodeFromOrificeArea(1))
    End Sub

    <Fact>
    Public Sub DropletSettling_FromCRe2ToVelocity()
        ' 1.3E7 × 1 × (1E-4)³ × 1000 / (1E-2)² = 130.
        Dim cRe2 = Correlation.cRe2calc(1, 1001, 0.0001, 0.00001)
        Assert.Equal(130, cRe2, 9)
        Dim c = Correlation.Ccalc(cRe2)
        Assert.Equal(8.169863, c, 6)
        Assert.Equal(0.398294, Correlation.UcCalc(1, 1001, 0.0001, c), 6)
        ' Above 1E6 the fit is read at 1E6.
        Assert.Equal(0.441794, Correlation.Ccalc(10000000.0), 6)
    End Sub

    <Fact>
    Public Sub VesselGeometry_HeightInvertsPartialArea()
        Assert.Equal(Math.PI / 2, Correlation.PartialArea(2, 1), 12)
        Assert.Equal(3 * 0.614185, Correlation.PartialVolume(2, 3, 0.5), 6)
        Assert.Equal(0.5, Correlation.Height(2, 0.6141848493), 8)
        Assert.Equal(0, Correlation.Height(2, 0))
        Assert.Equal(2, Correlation.Height(2, Math.PI))
        Assert.Equal(Empty, Correlation.Height(2, 4))
    End Sub

    <Fact>
    Public Sub RootFinder_FindsARootAndRejectsEmptyBounds()
        Assert.Equal(Math.Sqrt(2), Correlation.RootFinder(Function(x) x * x - 2, 1, 0, 10), 6)
        Assert.Throws(Of IndexOutOfRangeException)(Function() Correlation.RootFinder(Function(x) x, 1, 2, 2))
    End Sub
End Class
