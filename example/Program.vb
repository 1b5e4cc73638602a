''' <summary>
''' What a caller of the library does for one gas relief case: relieving pressure, Kb, the HEM
''' maximum flux through a property package (here the ideal-gas stand-in), and the flow area.
''' </summary>
Module Program
    Sub Main()
        Dim SetP As Double = 11.013         ' bar a
        Dim Atmosphere As Double = 1.013    ' bar a
        Dim BackPressure As Double = 5.013  ' bar a
        Dim Temperature As Double = 400     ' K, at the inlet
        Dim R As Double = 287               ' J/(kg K), air
        Dim cp As Double = 1004.5           ' J/(kg K), air
        Dim MassFlow As Double = 2          ' kg/s
        Dim OrificeCode As String = "API_K"

        Dim Relieving = Correlation.RelievingPressure(SetP, 1, 0, Atmosphere)
        Console.WriteLine($"Relieving pressure: {Relieving:F3} bar a")

        Dim Kb = Correlation.BackPressureCorrectionFactor(SetP, 0, 1, BackPressure, 0, Atmosphere, 0)
        Console.WriteLine($"Kb (balanced valve): {Kb:F4}")

        Dim ppkg As IPhysicalPropertyPackage = New IdealGasPackage(R, cp)
        Dim strm As IFlowStream = New FlowStream()
        Dim Inlet = Relieving * 100000.0    ' Pa
        ppkg.FlashStream(strm, FlashType.PT, Inlet, Temperature)
        Dim Entropy = strm.GetPhaseByID(PhaseId.MIXED).Entropy.Value
        Dim Enthalpy = strm.GetPhaseByID(PhaseId.MIXED).Enthalpy.Value
        Dim Choked As Double, Iterations As Long
        Dim Flux = -Correlation.MINIMA2(ppkg, strm, 1000, Inlet, 0.000001, 100, Choked, Entropy, Enthalpy, Iterations, 0, 0)
        Console.WriteLine($"Choked pressure: {Choked / 100000.0:F3} bar a ({Choked / Inlet:F3} of the inlet)")
        Console.WriteLine($"HEM maximum mass flux: {Flux:F1} kg/(m² s)")

        Dim Area = MassFlow / Flux / Kb
        Console.WriteLine($"Required flow area: {Area * 1000000.0:F1} mm²")
        Console.WriteLine($"Orifice {OrificeCode}: {Correlation.OrificeAreaFromCode(OrificeCode) * 1000000.0:F1} mm²")
    End Sub
End Module
