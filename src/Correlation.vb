' Shared engineering correlations for pressure-relief calculations: overpressure and MAWP limits,
' allowable back pressure with an optional pipe-stress cap, back-pressure, viscosity and other
' correction factors, critical pressure ratios, orifice size codes, droplet terms, and liquid
' depth versus area in a circular section. Most functions are independent formulas or table
' lookups. The links between them are CalculateMAWP inverting RelievingPressure,
' AllowableBackpressure calling AllowableStress, CodeFromOrificeArea inverting
' OrificeAreaFromCode, and Height inverting the segment area of PartialArea. MINIMA2 searches
' pressure for the minimum of HemMassFlux, which flashes a stream through the property package on
' every evaluation. RootFinder repeatedly evaluates a caller's function and hands each value to
' Root2N, which keeps its search state in a caller-owned array and an iteration code until that
' code drops to zero or below.
Imports BelneLia.Hydraulics.PropertyUtilities
''' <summary>
''' Every member is Shared, so the class holds no instance state; between calls only Root2N's Static
''' EPS and the array D owned by RootFinder persist.
''' </summary>
Public Class Correlation
    ''' <summary>
    ''' Function type that RootFinder drives; RootFinder looks for the x where it returns 0, because
    ''' it sets the target D(4) to 0.
    ''' </summary>
    Delegate Function RootFindFn(x As Double) As Double
    ''' <summary>
    ''' Sentinel meaning "no result": CriticalPressureRatio, OrificeAreaFromCode and Height return
    ''' it, and BackPressureCorrectionFactor reads it as "back pressure not given", so callers must
    ''' test for it before using a result.
    ''' </summary>
    Const empty As Double = -32767
    'pressure calc
    Public Shared Function RelievingPressure(ByVal SetP As Double, ByVal Valves As Integer, ByVal Contingency As Integer, ByVal AtmosphericPressure As Double) As Double
        Dim OP As Double
        Dim GaugeSetP As Double

        GaugeSetP = SetP - AtmosphericPressure

        ' Any Contingency other than 0 uses 21 %. Otherwise the fixed allowances meet the
        ' percentage ones at the breakpoints (0.1 × 2.068 = 0.2068 for one valve, 0.16 × 1.724 ≈
        ' 0.2758 for several), so the result barely jumps there. Valves of 0 or below always
        ' reaches the 16 % branch.
        If Contingency = 0 Then
            If Valves = 1 And GaugeSetP < 2.068 Then
                OP = 0.2068

            ElseIf Valves = 1 And GaugeSetP >= 2.068 Then
                OP = 0.1 * GaugeSetP

            ElseIf Valves > 1 And GaugeSetP < 1.724 Then
                OP = 0.2757

            Else
                OP = 0.16 * GaugeSetP
            End If

        Else
            OP = 0.21 * GaugeSetP
        End If

        RelievingPressure = GaugeSetP + OP + AtmosphericPressure

    End Function


    ''' <summary>
    ''' Returns the lower of a valve-type back pressure limit ST and, when DoPipe is set and wall
    ''' &gt; 0, a pipe pressure limit from the allowable stress; both limits and the result are
    ''' absolute.
    ''' </summary>
    Public Shared Function AllowableBackpressure(ByVal ValveType As Integer, ByVal SetP As Double, ByVal ValveCount As Integer, ByVal Contingency As Integer, ByVal DoPipe As Boolean, ByVal Material As Integer, ByVal Diameter As Double, ByVal wall As Double, ByVal Temp As Double, ByVal AtmosphericPressure As Double) As Double
        Dim GaugeSetP As Double
        Dim ST As Double
        Dim OutsideDiameter As Double
        Dim W As Double
        Dim CriticalRuptureStress As Double
        Dim PipeLimit As Double


        GaugeSetP = SetP - AtmosphericPressure

        ' ValveType 0 and 1 allow 40 % and 10 % of the gauge set pressure, 2 allows the full SetP,
        ' and any other value allows half of the absolute SetP with no atmospheric correction.
        If ValveType = 0 Then
            ST = (0.4) * GaugeSetP + AtmosphericPressure
        ElseIf ValveType = 1 Then
            ST = (0.1) * GaugeSetP + AtmosphericPressure
        ElseIf ValveType = 2 Then
            ST = SetP
        Else
            ST = (0.5) * SetP
        End If

        If DoPipe And (wall > 0) Then
            ' Temp is rescaled as Temp × 1.8 + 32 before the lookup, so AllowableStress's
            ' breakpoints 200 and 300 apply on that scale.
            CriticalRuptureStress = Correlation.AllowableStress(Material, Temp * 1.8 + 32)

            ' A negative stress returns AtmosphericPressure, which is zero gauge allowance, and ST
            ' is not considered.
            If (CriticalRuptureStress < 0) Then
                Return AtmosphericPressure
            End If

            ' Converts millimetres to inches; OutsideDiameter is Diameter plus both walls.
            OutsideDiameter = (Diameter + 2 * wall) * 0.03937
            W = wall * 0.03937
            ' Turns stress into pressure and converts psi to bar. Example: Diameter 100, wall
            ' 5 and stress 18750 give OutsideDiameter / (2W) = 11.0 and 0.85 × 18750 / 10.6 /
            ' 14.504 ≈ 103.7.
            PipeLimit = 0.85 * CriticalRuptureStress / (OutsideDiameter / (2 * W) - 0.4) / 14.5037626

            ' PipeLimit is gauge, so AtmosphericPressure is added before comparing with the
            ' absolute ST; the smaller of the two is returned.
            If (PipeLimit + AtmosphericPressure > ST) Then
                Return ST
            End If

            Return PipeLimit + AtmosphericPressure
        Else
            Return ST
        End If


    End Function

    ''' <summary>
    ''' Material 0 gives 18750 below t = 200 and a cubic in t from there on; every other Material
    ''' gives 15600 below t = 300 and a different cubic above. The cubics are not bounded, and
    ''' AllowableBackpressure treats a negative result as having no pipe capacity.
    ''' </summary>
    Public Shared Function AllowableStress(ByVal Material As Integer, ByVal t As Double) As Double
        If Material = 0 Then
            If t < 200 Then
                AllowableStress = 18750
            Else
                AllowableStress = 21948 - 34.8859 * t + 0.0705 * t * t - 0.00005 * t * t * t
            End If
        Else
            If t < 300 Then
                AllowableStress = 15600
            Else
                AllowableStress = 16254 + 34.718 * t - 0.12254 * t * t + 0.00008 * t * t * t
            End If
        End If
    End Function

    ''' <summary>
    ''' Evaluates 1 / (0.9935 + 2.878/√re + 342.75/re^1.5) and clamps it to 0.29…1. Examples: re =
    ''' 10000 gives about 0.978 and re = 100 about 0.616; very large re tends to 1/0.9935, which the
    ''' clamp turns into 1. re = 0 makes the denominator infinite and gives 0.29, while a negative
    ''' re gives NaN, which neither clamp catches.
    ''' </summary>
    Public Shared Function ViscosityCorrectionFactor(ByVal re As Double) As Double

        ViscosityCorrectionFactor = 1 / (0.9935 + (2.878 / Math.Sqrt(re)) + (342.75 / re ^ 1.5))

        If ViscosityCorrectionFactor > 1 Then ViscosityCorrectionFactor = 1

        If ViscosityCorrectionFactor < 0.29 Then ViscosityCorrectionFactor = 0.29

    End Function

    ''' <summary>
    ''' Bilinear interpolation in a table of K by pressure and temperature: P holds 28 rising
    ''' pressures from 15 to 3000, T holds 10 temperatures from 300 to 1200, and K(i, j) is the
    ''' value at P(i), T(j). All three arrays are rebuilt on every call.
    ''' </summary>
    Public Shared Function KshCalc(ByVal Temp As Double, ByVal Pres As Double) As Double

        Dim T(9), P(27), K(27, 9), CellArea As Double
        Dim I As Integer

        T(0) = 300
        T(1) = 400
        T(2) = 500
        T(3) = 600
        T(4) = 700
        T(5) = 800
        T(6) = 900
        T(7) = 1000
        T(8) = 1100
        T(9) = 1200

        P(0) = 15
        P(1) = 20
        P(2) = 40
        P(3) = 60
        P(4) = 80
        P(5) = 100
        P(6) = 120
        P(7) = 140
        P(8) = 160
        P(9) = 180
        P(10) = 200
        P(11) = 220
        P(12) = 240
        P(13) = 260
        P(14) = 280
        P(15) = 300
        P(16) = 350
        P(17) = 400
        P(18) = 500
        P(19) = 600
        P(20) = 800
        P(21) = 1000
        P(22) = 1250
        P(23) = 1500
        P(24) = 1750
        P(25) = 2000
        P(26) = 2500
        P(27) = 3000

        K(0, 0) = 1
        K(0, 1) = 0.98
        K(0, 2) = 0.93
        K(0, 3) = 0.88
        K(0, 4) = 0.84
        K(0, 5) = 0.8
        K(0, 6) = 0.77
        K(0, 7) = 0.74
        K(0, 8) = 0.72
        K(0, 9) = 0.7
        K(1, 0) = 1
        K(1, 1) = 0.98
        K(1, 2) = 0.93
        K(1, 3) = 0.88
        K(1, 4) = 0.84
        K(1, 5) = 0.8
        K(1, 6) = 0.77
        K(1, 7) = 0.74
        K(1, 8) = 0.72
        K(1, 9) = 0.7
        K(2, 0) = 1
        K(2, 1) = 0.99
        K(2, 2) = 0.93
        K(2, 3) = 0.88
        K(2, 4) = 0.84
        K(2, 5) = 0.81
        K(2, 6) = 0.77
        K(2, 7) = 0.74
        K(2, 8) = 0.72
        K(2, 9) = 0.7
        K(3, 0) = 1
        K(3, 1) = 0.99
        K(3, 2) = 0.93
        K(3, 3) = 0.88
        K(3, 4) = 0.84
        K(3, 5) = 0.81
        K(3, 6) = 0.77
        K(3, 7) = 0.75
        K(3, 8) = 0.72
        K(3, 9) = 0.7
        K(4, 0) = 1
        K(4, 1) = 0.99
        K(4, 2) = 0.93
        K(4, 3) = 0.88
        K(4, 4) = 0.84
        K(4, 5) = 0.81
        K(4, 6) = 0.77
        K(4, 7) = 0.75
        K(4, 8) = 0.72
        K(4, 9) = 0.7
        K(5, 0) = 1
        K(5, 1) = 0.99
        K(5, 2) = 0.94
        K(5, 3) = 0.89
        K(5, 4) = 0.84
        K(5, 5) = 0.81
        K(5, 6) = 0.77
        K(5, 7) = 0.75
        K(5, 8) = 0.72
        K(5, 9) = 0.7
        K(6, 0) = 1
        K(6, 1) = 0.99
        K(6, 2) = 0.94
        K(6, 3) = 0.89
        K(6, 4) = 0.84
        K(6, 5) = 0.81
        K(6, 6) = 0.78
        K(6, 7) = 0.75
        K(6, 8) = 0.72
        K(6, 9) = 0.7
        K(7, 0) = 1
        K(7, 1) = 0.99
        K(7, 2) = 0.94
        K(7, 3) = 0.89
        K(7, 4) = 0.85
        K(7, 5) = 0.81
        K(7, 6) = 0.78
        K(7, 7) = 0.75
        K(7, 8) = 0.72
        K(7, 9) = 0.7
        K(8, 0) = 1
        K(8, 1) = 0.99
        K(8, 2) = 0.94
        K(8, 3) = 0.89
        K(8, 4) = 0.85
        K(8, 5) = 0.81
        K(8, 6) = 0.78
        K(8, 7) = 0.75
        K(8, 8) = 0.72
        K(8, 9) = 0.7
        K(9, 0) = 1
        K(9, 1) = 0.99
        K(9, 2) = 0.94
        K(9, 3) = 0.89
        K(9, 4) = 0.85
        K(9, 5) = 0.81
        K(9, 6) = 0.78
        K(9, 7) = 0.75
        K(9, 8) = 0.72
        K(9, 9) = 0.7
        K(10, 0) = 1
        K(10, 1) = 0.99
        K(10, 2) = 0.95
        K(10, 3) = 0.89
        K(10, 4) = 0.85
        K(10, 5) = 0.81
        K(10, 6) = 0.78
        K(10, 7) = 0.75
        K(10, 8) = 0.72
        K(10, 9) = 0.7
        K(11, 0) = 1
        K(11, 1) = 0.99
        K(11, 2) = 0.95
        K(11, 3) = 0.89
        K(11, 4) = 0.85
        K(11, 5) = 0.81
        K(11, 6) = 0.78
        K(11, 7) = 0.75
        K(11, 8) = 0.72
        K(11, 9) = 0.7
        K(12, 0) = 1
        K(12, 1) = 1
        K(12, 2) = 0.95
        K(12, 3) = 0.9
        K(12, 4) = 0.85
        K(12, 5) = 0.81
        K(12, 6) = 0.78
        K(12, 7) = 0.75
        K(12, 8) = 0.72
        K(12, 9) = 0.7
        K(13, 0) = 1
        K(13, 1) = 1
        K(13, 2) = 0.95
        K(13, 3) = 0.9
        K(13, 4) = 0.85
        K(13, 5) = 0.81
        K(13, 6) = 0.78
        K(13, 7) = 0.75
        K(13, 8) = 0.72
        K(13, 9) = 0.7
        K(14, 0) = 1
        K(14, 1) = 1
        K(14, 2) = 0.96
        K(14, 3) = 0.9
        K(14, 4) = 0.85
        K(14, 5) = 0.81
        K(14, 6) = 0.78
        K(14, 7) = 0.75
        K(14, 8) = 0.72
        K(14, 9) = 0.7
        K(15, 0) = 1
        K(15, 1) = 1
        K(15, 2) = 0.96
        K(15, 3) = 0.9
        K(15, 4) = 0.85
        K(15, 5) = 0.81
        K(15, 6) = 0.78
        K(15, 7) = 0.75
        K(15, 8) = 0.72
        K(15, 9) = 0.7
        K(16, 0) = 1
        K(16, 1) = 1
        K(16, 2) = 0.96
        K(16, 3) = 0.9
        K(16, 4) = 0.86
        K(16, 5) = 0.82
        K(16, 6) = 0.78
        K(16, 7) = 0.75
        K(16, 8) = 0.72
        K(16, 9) = 0.7
        K(17, 0) = 1
        K(17, 1) = 1
        K(17, 2) = 0.96
        K(17, 3) = 0.91
        K(17, 4) = 0.86
        K(17, 5) = 0.82
        K(17, 6) = 0.78
        K(17, 7) = 0.75
        K(17, 8) = 0.72
        K(17, 9) = 0.7
        K(18, 0) = 1
        K(18, 1) = 1
        K(18, 2) = 0.96
        K(18, 3) = 0.92
        K(18, 4) = 0.86
        K(18, 5) = 0.82
        K(18, 6) = 0.78
        K(18, 7) = 0.75
        K(18, 8) = 0.73
        K(18, 9) = 0.7
        K(19, 0) = 1
        K(19, 1) = 1
        K(19, 2) = 0.97
        K(19, 3) = 0.92
        K(19, 4) = 0.87
        K(19, 5) = 0.82
        K(19, 6) = 0.79
        K(19, 7) = 0.75
        K(19, 8) = 0.73
        K(19, 9) = 0.7
        K(20, 0) = 1
        K(20, 1) = 1
        K(20, 2) = 1
        K(20, 3) = 0.95
        K(20, 4) = 0.88
        K(20, 5) = 0.83
        K(20, 6) = 0.79
        K(20, 7) = 0.76
        K(20, 8) = 0.73
        K(20, 9) = 0.7
        K(21, 0) = 1
        K(21, 1) = 1
        K(21, 2) = 1
        K(21, 3) = 0.96
        K(21, 4) = 0.89
        K(21, 5) = 0.84
        K(21, 6) = 0.78
        K(21, 7) = 0.76
        K(21, 8) = 0.73
        K(21, 9) = 0.71
        K(22, 0) = 1
        K(22, 1) = 1
        K(22, 2) = 1
        K(22, 3) = 0.97
        K(22, 4) = 0.91
        K(22, 5) = 0.85
        K(22, 6) = 0.8
        K(22, 7) = 0.77
        K(22, 8) = 0.74
        K(22, 9) = 0.71
        K(23, 0) = 1
        K(23, 1) = 1
        K(23, 2) = 1
        K(23, 3) = 1
        K(23, 4) = 0.93
        K(23, 5) = 0.86
        K(23, 6) = 0.81
        K(23, 7) = 0.77
        K(23, 8) = 0.74
        K(23, 9) = 0.71
        K(24, 0) = 1
        K(24, 1) = 1
        K(24, 2) = 1
        K(24, 3) = 1
        K(24, 4) = 0.94
        K(24, 5) = 0.86
        K(24, 6) = 0.81
        K(24, 7) = 0.77
        K(24, 8) = 0.73
        K(24, 9) = 0.7
        K(25, 0) = 1
        K(25, 1) = 1
        K(25, 2) = 1
        K(25, 3) = 1
        K(25, 4) = 0.95
        K(25, 5) = 0.86
        K(25, 6) = 0.8
        K(25, 7) = 0.76
        K(25, 8) = 0.72
        K(25, 9) = 0.69
        K(26, 0) = 1
        K(26, 1) = 1
        K(26, 2) = 1
        K(26, 3) = 1
        K(26, 4) = 0.95
        K(26, 5) = 0.85
        K(26, 6) = 0.78
        K(26, 7) = 0.73
        K(26, 8) = 0.69
        K(26, 9) = 0.66
        K(27, 0) = 1
        K(27, 1) = 1
        K(27, 2) = 1
        K(27, 3) = 1
        K(27, 4) = 1
        K(27, 5) = 0.82
        K(27, 6) = 0.74
        K(27, 7) = 0.69
        K(27, 8) = 0.65
        K(27, 9) = 0.62

        ' Inputs are clamped to the table edges, so points beyond the grid take edge values rather
        ' than being extrapolated.
        If Temp > 1200 Then Temp = 1200

        If Temp < 300 Then Temp = 300

        If Pres > 3000 Then Pres = 3000

        If Pres < 15 Then Pres = 15

        Dim tLow, tHigh, pLow, pHigh As Integer

        ' 999 stands for "no cell found"; the searches below replace it with the indices of the
        ' grid points bracketing the input.
        tLow = 999
        tHigh = 999

        ' Finds the cell with T(tLow) ≤ Temp ≤ T(tHigh). An exact grid value takes the cell above
        ' it, or the cell below at the last point 1200, so tHigh never passes 9. After clamping,
        ' T(I + 1) is read only for I < 9.
        For I = 0 To 9

            If Temp < T(0) Or Temp > T(9) Then
                Exit For
            ElseIf Temp = T(I) Then
                If I < 9 Then
                    tLow = I
                    tHigh = I + 1
                Else
                    tLow = I - 1
                    tHigh = I
                End If
                Exit For
            ElseIf Temp > T(I) And Temp < T(I + 1) Then
                tLow = I
                tHigh = I + 1
                Exit For
            End If

        Next

        pLow = 999
        pHigh = 999

        ' Same search over P. At an exact grid pressure either adjoining cell gives that row's
        ' value exactly, because the bilinear weights then put all weight on that row.
        For I = 0 To 27

            If Pres < P(0) Or Pres > P(27) Then
                Exit For
            ElseIf Pres = P(I) Then
                If I < 9 Then
                    pLow = I
                    pHigh = I + 1
                Else
                    pLow = I - 1
                    pHigh = I
                End If
                Exit For
            ElseIf Pres > P(I) And Pres < P(I + 1) Then
                pLow = I
                pHigh = I + 1
                Exit For
            End If

        Next

        ' 9.99 marks failure; after the clamps it is reached only when an input is NaN, since
        ' every comparison with NaN is False.
        If pLow <> 999 And pHigh <> 999 And tLow <> 999 And tHigh <> 999 Then

            ' CellArea is the cell's P × T area. Example: Temp 350 and Pres 15 give the cell
            ' 300–400 by 15–20 with area 500, and a result of 0.5 × 1 + 0.5 × 0.98 = 0.99.
            CellArea = (P(pHigh) - P(pLow)) * (T(tHigh) - T(tLow))

            KshCalc = 0

            ' Each corner's weight is the area of the opposite sub-rectangle divided by CellArea,
            ' so the four weights sum to 1 and a corner counts more the closer the point lies to
            ' it.
            KshCalc = (KshCalc + (((P(pHigh) - Pres) * (T(tHigh) - Temp)) * K(pLow, tLow)) / CellArea)
            KshCalc = (KshCalc + (((Pres - P(pLow)) * (T(tHigh) - Temp)) * K(pHigh, tLow)) / CellArea)
            KshCalc = (KshCalc + (((P(pHigh) - Pres) * (Temp - T(tLow))) * K(pLow, tHigh)) / CellArea)
            KshCalc = (KshCalc + (((Pres - P(pLow)) * (Temp - T(tLow))) * K(pHigh, tHigh)) / CellArea)

        Else

            KshCalc = 9.99

        End If

    End Function

    ''' <summary>
    ''' Returns 1 below p1 = 1500 and a ratio of two linear terms from 1500 on. Example: p1 = 2000
    ''' gives (381.2 − 1000) / (458.4 − 1061) ≈ 1.027, and p1 = 1500 gives about 0.996, so the step
    ''' at the breakpoint is small.
    ''' </summary>
    Public Shared Function KnCalc(ByVal p1 As Double) As Double

        If 1500 > p1 Then KnCalc = 1 Else KnCalc = ((0.1906 * p1) - 1000) / ((0.2292 * p1) - 1061)

    End Function

    ''' <summary>
    ''' Three pieces: 0.6 below pop = 10, A + B·pop + C·pop^1.5 from 10 up to 25, and a straight
    ''' line from 25 on. Example: pop = 25 on the line gives 0.0904 + 0.9095 ≈ 1.000, and pop = 10
    ''' in the middle piece gives about 0.605, so both joins are close but not exact.
    ''' </summary>
    Public Shared Function KpCalc(ByVal pop As Double) As Double

        Dim A As Double, B As Double, C As Double

        If pop < 10 Then
            KpCalc = 0.6
        ElseIf pop >= 25 Then
            A = 0.00361597563
            B = 0.9095407006
            KpCalc = (A * pop) + B
        Else
            A = -0.00428708748
            B = 0.09715687564
            C = -0.01144063808
            KpCalc = (A) + (B * pop) + (C * pop ^ (3 / 2))
        End If

    End Function

    ''' <summary>
    ''' 0.9 when RuptureDisc is True, otherwise 1.0.
    ''' </summary>
    Public Shared Function KcCalc(ByVal RuptureDisc As Boolean) As Double

        If RuptureDisc Then KcCalc = 0.9 Else KcCalc = 1.0

    End Function

    ''' <summary>
    ''' Inverse of RelievingPressure: from an absolute allowed relieving pressure it finds the
    ''' absolute set pressure whose relieving pressure equals it. Example: psvInletPressure 12.013,
    ''' AtmosphericPressure 1.013, one valve, Contingency 0 gives gauge 11 ≥ 2.2748, so 11 / 1.1 =
    ''' 10 and 11.013 is returned, which RelievingPressure maps back to 12.013.
    ''' </summary>
    Public Shared Function CalculateMAWP(ByVal psvInletPressure As Double, ByVal AtmosphericPressure As Double, ByVal nValves As Integer, ByVal Contingency As Integer) As Double
        Dim allowablerelieving As Double
        Dim mawpClimit As Double

        allowablerelieving = psvInletPressure - AtmosphericPressure

        If Contingency = 0 Then
            ' The gauge breakpoints are RelievingPressure's breakpoints plus their fixed
            ' overpressure (2.068 + 0.2068 = 2.2748), so each branch undoes the matching branch
            ' there.
            If (nValves = 1 And allowablerelieving < 2.2748) Then
                mawpClimit = (allowablerelieving - 0.2068)
            ElseIf (nValves = 1 And allowablerelieving >= 2.2748) Then
                mawpClimit = allowablerelieving / 1.1
            ElseIf (nValves > 1 And allowablerelieving < 1.9991) Then
                mawpClimit = allowablerelieving - 0.2757
            Else
                mawpClimit = allowablerelieving / 1.16
            End If
        Else
            mawpClimit = allowablerelieving / 1.21
        End If

        Return mawpClimit + AtmosphericPressure
    End Function

    ''' <summary>
    ''' Returns a multiplier from 0 to 1 that shrinks with back pressure; only ValveType 0 is
    ''' reduced, and every other type gets 1. For ValveType 0, the ratio BAR of gauge back pressure
    ''' to gauge set pressure is fed into a curve chosen by IsLiquid, then Year, and for gas also by
    ''' Contingency and ValveCount.
    ''' </summary>
    Public Shared Function BackPressureCorrectionFactor(ByVal SetPres As Double, ByVal ValveType As Integer, ByVal ValveCount As Integer, ByVal BackPr As Double, ByVal AllowPr As Double, ByVal AtmosphericPressure As Double, ByVal Contingency As Double, Optional IsLiquid As Boolean = False, Optional Year As Integer = 2) As Double

        Dim BAR As Double
        Dim Factor As Double

        Dim BP As Double = BackPr

        ' A BackPr equal to the sentinel empty means no back pressure was given, and AllowPr is
        ' used in its place.
        If BackPr = empty Then BP = AllowPr

        If ValveType = 0 Then
            If SetPres > AtmosphericPressure Then
                ' Both pressures are made gauge before dividing, so BAR 0 means back pressure at
                ' atmospheric.
                BAR = (BP - AtmosphericPressure) / (SetPres - AtmosphericPressure)

                ' Every curve below is evaluated at BAR of 0.5 or less; any larger ratio is rated
                ' as 0.5.
                If (BAR > 0.5) Then BAR = 0.5

                If (IsLiquid = False) Then

                    If Year >= 2 Then

                        ' Contingency is a Double compared with exactly 1.0; any other value goes
                        ' on to the valve-count curves.
                        If (Contingency = 1.0) Then
                            Factor = 1

                        ElseIf (ValveCount = 1) Then
                            ' Single valve: 1 below BAR 0.3, then a quartic that starts at about
                            ' 0.9995 at 0.3 and falls to about 0.687 at 0.5.
                            If (BAR < 0.3) Then
                                Factor = 1
                            Else
                                Factor = -28.7237429378843 * BAR ^ 4 + 58.7610422450749 * BAR ^ 3 - 45.254675221444 * BAR ^ 2 + 13.66342436849 * BAR - 0.380508261180746
                            End If

                        Else
                            ' Several valves: the factor stays 1 up to BAR 0.379 before a
                            ' different quartic applies.
                            If (BAR < 0.379) Then
                                Factor = 1
                            Else
                                Factor = 144.119477199774 * BAR ^ 4 - 262.422547166447 * BAR ^ 3 + 178.612205230005 * BAR ^ 2 - 54.5961727126601 * BAR + 7.34679431606657
                            End If
                        End If

                    Else

                        ' Year below 2 with Contingency 1: linear from 0.3, where it equals 1.0,
                        ' down to 1.105 − 0.175 = 0.93 at BAR 0.5.
                        If (Contingency = 1.0) Then
                            If (BAR < 0.3) Then
                                Factor = 1
                            Else
                                Factor = 1.105 - 0.35 * BAR
                            End If
                        Else
                            If (BAR < 0.3) Then
                                Factor = 1
                            Else
                                ' This polynomial takes BAR in percent, so BAR 0.4 is evaluated at
                                ' B = 40.
                                Dim B As Double = BAR * 100
                                Factor = -0.0000000000167273212820134 * B ^ 9 + 0.00000000564937468414795 * B ^ 8 + -0.000000839344667175056 * B ^ 7 + 0.0000719290776312489 * B ^ 6 + -0.00391306592902152 * B ^ 5 + 0.139895124548637 * B ^ 4 + -3.27860510608768 * B ^ 3 + 48.3982651728218 * B ^ 2 + -406.146871971339 * B + 1464.61640257576
                            End If
                        End If

                    End If


                Else 'if liquid
                    ' Liquid ignores Year, Contingency and ValveCount. Example: BAR 0.5 gives
                    ' 1.15777 − 0.490885 ≈ 0.667; just at 0.16 the line gives about 1.0007, which
                    ' the final clamp turns into 1.
                    If (BAR < 0.16) Then
                        Factor = 1
                    Else
                        Factor = -0.98177 * BAR + 1.15777
                    End If
                End If

            Else
                ' A set pressure at or below atmospheric leaves no gauge value to divide by, so
                ' the factor is 0.
                Factor = 0
            End If
        ElseIf ValveType = 1 Then
            Factor = 1
        Else
            Factor = 1
        End If

        ' The final clamp to 0…1 also bounds any polynomial result that strays outside that range.
        If Factor > 1 Then
            Factor = 1
        ElseIf Factor < 0 Then
            Factor = 0
        End If

        BackPressureCorrectionFactor = Factor

    End Function

    ''' <summary>
    ''' Newton's method on F(Etac) = 0 starting from Etac = 0.6, with DF the derivative of F. It
    ''' stops when a step moves less than 0.0001 and returns the new estimate, or returns empty
    ''' after 25 iterations without that. A step to zero or below makes Math.Log produce NaN or
    ''' −Infinity, every later comparison fails, and the run ends with empty.
    ''' </summary>
    Public Shared Function CriticalPressureRatio(ByVal Omega As Double) As Double

        Dim F As Double, DF As Double, Etac As Double, EtacNext As Double, I As Integer
        Dim MaxIterations As Integer, ToleranceReached As Boolean
        Etac = 0.6
        ToleranceReached = False
        MaxIterations = 25
        For I = 1 To MaxIterations
            F = Etac ^ 2 + (Omega ^ 2 - 2 * Omega) * (1 - Etac) ^ 2 + 2 * Omega ^ 2 * Math.Log(Etac) + 2 * Omega ^ 2 * (1 - Etac)
            DF = 2 * Etac * (1 + Omega ^ 2 - 2 * Omega) + (4 * Omega - 4 * Omega ^ 2) + 2 * Omega ^ 2 / Etac
            EtacNext = Etac - F / DF
            If Math.Abs(EtacNext - Etac) < 0.0001 Then
                ToleranceReached = True
                Exit For
            Else
                Etac = EtacNext
            End If
        Next
        If ToleranceReached Then
            Return EtacNext
        Else
            Return empty
        End If

    End Function

    ''' <summary>
    ''' EtaCritical divides by 2w − 1, which is zero at w = 0.5, so exactly 0.5 is replaced by the
    ''' mean of the results at 0.51 and 0.49; values merely close to 0.5 go straight through.
    ''' </summary>
    Public Shared Function CPRSCLOW(ByVal Omega As Double, ByVal SPR As Double) As Double
        If Omega = 0.5 Then
            Return 0.5 * (EtaCritical(Omega + 0.01, SPR) + EtaCritical(Omega - 0.01, SPR))
        Else
            Return EtaCritical(Omega, SPR)
        End If
    End Function

    ''' <summary>
    ''' Computes B = 2w/(2w − 1) and returns etas·B·(1 − √(1 − 1/(B·etas))), capped at etas.
    ''' Example: w = 1, etas = 1 gives B = 2, S = √0.5 ≈ 0.707 and 2 × 0.293 ≈ 0.586. When B·etas
    ''' lies between 0 and 1 the square root is of a negative number, and the NaN passes through
    ''' Math.Min.
    ''' </summary>
    Public Shared Function EtaCritical(w As Double, etas As Double) As Double

        Dim B As Double

        B = 2 * w / (2 * w - 1)

        Dim S As Double

        S = Math.Sqrt(1 - (1 / B / etas))

        Return Math.Min(etas * B * (1 - S), etas)

    End Function

    ''' <summary>
    ''' Flashes strm at pressure Pres and entropy Entr, then returns −ρ·√(2·(enth − h)) from the
    ''' mixed phase's density and enthalpy. The sign is flipped so that MINIMA2, which minimises,
    ''' finds the pressure of largest flux. If enth is below the flashed enthalpy, the square root
    ''' argument is negative and the result is NaN.
    ''' </summary>
    Public Shared Function HemMassFlux(ByRef ppkg As IPhysicalPropertyPackage, ByRef strm As IFlowStream, ByVal Pres As Double, ByVal Entr As Double, ByVal enth As Double) As Double
        Dim h_minus As Double
        ' Density and enthalpy are read from strm after the call, so the flash must leave its
        ' results on strm itself.
        ppkg.FlashStream(strm, FlashType.PS, Pres, Entr)
        h_minus = strm.GetPhaseByID(PhaseId.MIXED).Enthalpy.Value
        HemMassFlux = -strm.GetPhaseByID(PhaseId.MIXED).Density.Value * Math.Sqrt(2 * (enth - h_minus))
    End Function

    ''' <summary>
    ''' Brent's one-dimensional minimisation of HemMassFlux over pressure in [a, b], mixing
    ''' golden-section steps with parabolic interpolation through w (best point so far), v and x. On
    ''' convergence it writes the minimising pressure to XMin and returns the flux there; iter holds
    ''' the iteration count. a and b are ByVal and shrink locally to the current bracket.
    ''' </summary>
    Public Shared Function MINIMA2(ByRef ppkg As IPhysicalPropertyPackage, ByRef strm As IFlowStream, ByVal a As Double, ByVal b As Double, ByVal EPS As Double, ByVal MAXITER As Long, ByRef XMin As Double, ByVal Entr As Double, ByVal enth As Double, ByRef iter As Long, ByVal vle As Long, ByVal Enthalpy As Long) As Double
        Dim c, d, e, fu, fv, fw, fx, m, tol, tol1 As Double
        Dim p, q, r, u, v, x, w As Double

        ' With e = 0 the first pass skips the parabola; p, q and r still hold their initial 0, so
        ' the acceptance test 0 ≥ 0 forces a golden-section step.
        e = 0.0

        'Golden section ratio.
        c = (3.0 - Math.Sqrt(5.0)) / 2.0

        ' Initialization.
        w = a + c * (b - a)
        ' All three points start at a + c·(b − a), with c = (3 − √5)/2 ≈ 0.382.
        v = w
        x = v
        fw = HemMassFlux(ppkg, strm, w, Entr, enth)
        fv = fw
        fx = fv

        For iter = 1 To MAXITER
            m = 0.5 * (a + b)
            ' The tolerance mixes a relative part EPS·|w| with an absolute floor of 1e-10, so a
            ' minimum near pressure 0 can still converge.
            tol = EPS * Math.Abs(w) + 10.0 ^ -10.0
            tol1 = 2.0 * tol

            ' Convergence check.
            If (Math.Abs(w - m) <= (tol1 - 0.5 * (b - a))) Then
                ' The search stops once w lies within about 2·tol of the midpoint m of a bracket
                ' that has shrunk to that size.
                XMin = w
                MINIMA2 = fw
                Exit Function
            End If

            If (Math.Abs(e) > tol) Then
                'Construct a parabolic fit.
                r = (w - v) * (fw - fx)
                q = (w - x) * (fw - fv)
                ' p/q is the step from w to the vertex of the parabola through (w, fw), (v, fv)
                ' and (x, fx); q's sign is folded into p so that q can be taken positive.
                p = (w - x) * q - (w - v) * r
                q = 2.0 * (q - r)
                If (q > 0.0) Then
                    p = -p
                End If

                q = Math.Abs(q)
                ' r keeps the step before last and e the last step d; a parabolic step is accepted
                ' only if it is shorter than half of r and lands inside (a, b).
                r = e
                e = d
            End If
            'A parabolic interpolation step.
            If (Math.Abs(p) >= Math.Abs(0.5 * q * r) Or p <= q * (a - w) Or p >= q * (b - w)) Then
                'The above conditions determine
                'the acceptability of the parabolic fit.
                'Take the golden section step into the
                'larger of the two subintervals.
                If w >= m Then
                    ' Golden step into the larger part of the bracket: e is the distance from w to
                    ' the far end, and d takes 0.382 of it.
                    e = a - w
                Else
                    e = b - w
                End If

                d = c * e
            Else
                'Take the parabolic interpolation step.
                d = p / q
                u = w + d
                'Do not tolerate points that are too close to the endpoints.
                If (u - a < tol1 Or b - u < tol1) Then
                    ' A parabolic point within tol1 of either end is replaced by a step of tol
                    ' toward the midpoint.
                    d = Math.Sign(m - w) * tol
                End If
            End If

            ' Steps are never shorter than tol, so each new evaluation is at a point different
            ' from w.
            If (Math.Abs(d) >= tol) Then
                u = w + d
            Else
                u = w + Math.Sign(d) * tol
            End If

            fu = HemMassFlux(ppkg, strm, u, Entr, enth)

            'Update a, b, w, v, x, and the function values.
            If (fu <= fw) Then
                ' fu is at least as good: u becomes the new best w, the side beyond the old w is
                ' cut off, and the old points shift down to v and x.
                If (u >= w) Then
                    a = w
                Else
                    b = w
                End If

                x = v
                fx = fv
                v = w
                fv = fw
                w = u
                fw = fu
            Else
                ' fu is worse: u only narrows the bracket and may replace v or x as the second- or
                ' third-best point.
                If (u < w) Then
                    a = u
                Else
                    b = u
                End If

                If (fu <= fv Or v = w) Then
                    x = v
                    fx = fv
                    v = u
                    fv = fu
                ElseIf (fu <= fx Or x = w Or x = v) Then
                    x = u
                    fx = fu
                End If

            End If
        Next
    End Function

    ''' <summary>
    ''' Residual whose root in etag is sought: with yg computed below, it returns Alpha0/k·(1/etag −
    ''' 1) − Omega·(1/yg − 1). With yg0 = 0 and Etaa = 1, yg is 1, the Omega term vanishes and the
    ''' root is etag = 1. etag = 0, yg = 0, k = 0 or yg0 = 1 each divide by zero.
    ''' </summary>
    Public Shared Function EtagFunction(etag As Double, Etaa As Double, Omega As Double, Alpha0 As Double, k As Double, yg0 As Double) As Double
        'etag is the independent variable whose root we look for
        'Etaa should be set to 1 for sizing calculations
        'The other variables are calculated in the main sizing
        'Some comments on that equation: I don't know exactly what k^0 (it may just be k) is, so I will assume Alpha~Alpha0/k.  This
        'seems consistent if k is set to 1, and the reference claims this correlation is equivalent to CPR in that case.
        Dim yg As Double
        ' yg falls linearly from Etaa as etag grows, at the rate yg0/(1 − yg0).
        yg = Etaa - yg0 * etag / (1 - yg0)
        EtagFunction = Alpha0 / k * (1 / etag - 1) - Omega * (1 / yg - 1)

    End Function

    ''' <summary>
    ''' Maps a size code to its tabulated area and divides it by 1550, the same factor
    ''' CodeFromOrificeArea multiplies by. Example: "API_H" gives 0.785 / 1550 ≈ 0.000506.
    ''' </summary>
    Public Shared Function OrificeAreaFromCode(ByVal Code As String) As Double

        Dim A As Double

        Select Case Code

            Case Is = "API_1B"

                A = 0.054

            Case Is = "API_2B"

                A = 0.096

            Case Is = "API_3B"

                A = 0.172

            Case Is = "API_4B"

                A = 0.388

            Case Is = "API_D"

                A = 0.11

            Case Is = "API_E"

                A = 0.196

            Case Is = "API_F"

                A = 0.307

            Case Is = "API_G"

                A = 0.503

            Case Is = "API_H"

                A = 0.785

            Case Is = "API_J"

                A = 1.287

            Case Is = "API_K"

                A = 1.838

            Case Is = "API_L"

                A = 2.853

            Case Is = "API_M"

                A = 3.6

            Case Is = "API_N"

                A = 4.34

            Case Is = "API_P"

                A = 6.38

            Case Is = "API_Q"

                A = 11.05

            Case Is = "API_R"

                A = 16.0

            Case Is = "API_T"

                A = 26.0

            Case Else

                ' An unknown code returns the sentinel empty without the division.
                A = empty

        End Select

        If A = empty Then Return empty

        Return A / 1550

    End Function

    ''' <summary>
    ''' Inverse of OrificeAreaFromCode: multiplies Area by 1550 and returns the first code whose
    ''' table value lies within 0.01 % of the result, or "NotDefined" if none does. Example:
    ''' 0.000506452 becomes about 0.7850006, which matches "API_H".
    ''' </summary>
    Public Shared Function CodeFromOrificeArea(ByVal Area As Double) As String

        Dim A As Double

        A = Area * 1550

        Dim PercentTolerance As Double

        ' The tolerance is relative to the area. A zero or negative area gives a tolerance that no
        ' absolute difference is below, so the result is "NotDefined".
        PercentTolerance = A * 0.0001

        If Math.Abs(A - 0.054) < PercentTolerance Then : CodeFromOrificeArea = "API_1B"
        ElseIf Math.Abs(A - 0.096) < PercentTolerance Then : CodeFromOrificeArea = "API_2B"
        ElseIf Math.Abs(A - 0.172) < PercentTolerance Then : CodeFromOrificeArea = "API_3B"
        ElseIf Math.Abs(A - 0.388) < PercentTolerance Then : CodeFromOrificeArea = "API_4B"
        ElseIf Math.Abs(A - 0.11) < PercentTolerance Then : CodeFromOrificeArea = "API_D"
        ElseIf Math.Abs(A - 0.196) < PercentTolerance Then : CodeFromOrificeArea = "API_E"
        ElseIf Math.Abs(A - 0.307) < PercentTolerance Then : CodeFromOrificeArea = "API_F"
        ElseIf Math.Abs(A - 0.503) < PercentTolerance Then : CodeFromOrificeArea = "API_G"
        ElseIf Math.Abs(A - 0.785) < PercentTolerance Then : CodeFromOrificeArea = "API_H"
        ElseIf Math.Abs(A - 1.287) < PercentTolerance Then : CodeFromOrificeArea = "API_J"
        ElseIf Math.Abs(A - 1.838) < PercentTolerance Then : CodeFromOrificeArea = "API_K"
        ElseIf Math.Abs(A - 2.853) < PercentTolerance Then : CodeFromOrificeArea = "API_L"
        ElseIf Math.Abs(A - 3.6) < PercentTolerance Then : CodeFromOrificeArea = "API_M"
        ElseIf Math.Abs(A - 4.34) < PercentTolerance Then : CodeFromOrificeArea = "API_N"
        ElseIf Math.Abs(A - 6.38) < PercentTolerance Then : CodeFromOrificeArea = "API_P"
        ElseIf Math.Abs(A - 11.05) < PercentTolerance Then : CodeFromOrificeArea = "API_Q"
        ElseIf Math.Abs(A - 16.0) < PercentTolerance Then : CodeFromOrificeArea = "API_R"
        ElseIf Math.Abs(A - 26.0) < PercentTolerance Then : CodeFromOrificeArea = "API_T"
        Else : CodeFromOrificeArea = "NotDefined"
        End If

    End Function

    ''' <summary>
    ''' Evaluates 1.15·√(9.8·Ddrop·(ρL − ρV)/(ρV·c)); a larger c gives a lower velocity. Example: ρV
    ''' 1, ρL 1000, Ddrop 0.0001 m, c 1 gives 1.15·√0.979 ≈ 1.14 m/s. ρL below ρV gives NaN.
    ''' </summary>
    Public Shared Function UcCalc(rhoV As Double, rhoL As Double, Ddrop As Double, c As Double) As Double

        'Function to determine the minimum velocity necessary to support liquid falling through a gas
        'Ddrop must be in meters, rho in kg/m3, velocity in m/s

        Return 1.15 * Math.Sqrt(9.8 * Ddrop * (rhoL - rhoV) / rhoV / c)

    End Function

    ''' <summary>
    ''' Evaluates a fifth-degree polynomial in log10(cRe2) and returns 10 to that power, with cRe2
    ''' above 1e6 clamped to 1e6. Example: cRe2 = 1 makes every log term vanish, so the result is
    ''' 10^2.56985 ≈ 371.
    ''' </summary>
    Public Shared Function Ccalc(cRe2 As Double) As Double

        If cRe2 > 1000000 Then cRe2 = 1000000

        On Error Resume Next
        Dim A5, A4, A3, A2, A1, A0 As Double
        A5 = 0.00111631769483847
        A4 = -0.0194296376463733
        A3 = 0.122450895000837
        A2 = -0.251031577471897
        A1 = -0.639427054415641
        A0 = 2.56985001698548
        Dim l10 = Math.Log10(cRe2)
        Dim A = A5 * l10 ^ 5 + A4 * l10 ^ 4 + A3 * l10 ^ 3 + A2 * l10 ^ 2 + A1 * l10 + A0
        Return 10.0 ^ A

    End Function

    Public Shared Function cRe2calc(rhoV As Double, rhoL As Double, Ddrop As Double, mu As Double) As Double
        'Returns cRe2 given rhoV, rhoL (kg/m3), Ddrop (m), and mu (Pa*s)
        mu = 1000 * mu
        ' Returns 1.3e7·ρV·D³·(ρL − ρV)/(1000·mu)². mu is ByVal, so the scaling above does not
        ' reach the caller. Example: ρV 1, ρL 1000, D 0.0001 m, mu 1e-5 Pa·s gives 1.3e7 × 1e-12 ×
        ' 999 / 1e-4 ≈ 130.
        Return 10.0 ^ 7.0 * 13 / 10 * rhoV * Ddrop ^ 3 * (rhoL - rhoV) / mu ^ 2
    End Function


    ''' <summary>
    ''' Finds the depth h from 0 to d whose segment area A(h) = πr²/2 + r²·(asin(h/r − 1) +
    ''' ½·sin(2·asin(h/r − 1))) equals Area, using bisection on Area − A(h). The tolerance Perc·πr²
    ''' is one part in 1e11 of the full circle, and the sentinel empty is returned if 100 halvings
    ''' do not reach it.
    ''' </summary>
    Public Shared Function Height(d As Double, Area As Double) As Double

        'Calculate the height of liquid in a circular cross section given the diameter and the cross sectional area

        Dim Perc As Double
        Perc = 0.00000000001
        Dim r As Double
        r = d / 2
        Dim Result As Double
        Result = empty

        ' Near-empty and near-full areas are answered directly without iterating.
        If Math.Abs(Area) <= (Perc * Math.PI * r ^ 2) Then
            Result = 0
        ElseIf Math.Abs(Area - (Math.PI * r ^ 2)) <= (Perc * Math.PI * r ^ 2) Then
            Result = d
        Else
            Dim HLower As Double = 0

            Dim ALower As Double
            ' At h = 0 the asin is −π/2 and A(0) = 0, so ALower is Area; at h = d, A(d) = πr², so
            ' AUpper is Area − πr². For 0 < Area < πr² the two differ in sign and bracket the
            ' root.
            ALower = Area - ((Math.PI * r ^ 2) / 2) - r ^ 2 * (Math.Asin(HLower / r - 1) + 0.5 * (Math.Sin(2 * (Math.Asin(HLower / r - 1)))))

            Dim HUpper As Double = d

            Dim AUpper As Double
            AUpper = Area - ((Math.PI * r ^ 2) / 2) - r ^ 2 * (Math.Asin(HUpper / r - 1) + 0.5 * (Math.Sin(2 * (Math.Asin(HUpper / r - 1)))))

            Dim h As Double
            Dim Resid As Double

            Dim ToleranceReached As Boolean
            ToleranceReached = False
            For I = 1 To 100

                ' Example: Area = πr²/2 gives h = r on the first pass with a residual of 0.
                h = (HLower + HUpper) / 2

                Resid = Area - ((Math.PI * r ^ 2) / 2) - r ^ 2 * (Math.Asin(h / r - 1) + 0.5 * (Math.Sin(2 * (Math.Asin(h / r - 1)))))

                ' Keeps whichever half still holds a sign change. For Area outside (0, πr²)
                ' neither branch fires, h stays at d/2, and the loop ends with empty.
                If (Resid * ALower) < 0 Then
                    AUpper = Resid
                    HUpper = h
                ElseIf (Resid * AUpper) < 0 Then
                    ALower = Resid
                    HLower = h
                End If
                If (Math.Abs(Resid) < (Perc * Math.PI * r ^ 2)) Then
                    ToleranceReached = True
                    Exit For
                End If
            Next

            If ToleranceReached Then Result = h
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Segment area at depth h times the length L.
    ''' </summary>
    Public Shared Function PartialVolume(d As Double, L As Double, h As Double) As Double
        Return PartialArea(d, h) * L
    End Function

    ''' <summary>
    ''' Area of a circular segment of depth h in the direct form that Height inverts. Example: h = r
    ''' gives r²·π/2 = πr²/2, and h = d gives πr². A depth outside 0…d gives NaN.
    ''' </summary>
    Public Shared Function PartialArea(d As Double, h As Double) As Double
        Dim r As Double
        r = 0.5 * d
        Return r * r * Math.Acos((r - h) / r) - (r - h) * Math.Sqrt(2 * r * h - h * h)
    End Function

    ''' <summary>
    ''' Solves F(X) = 0 within [Xmin, Xmax] by driving Root2N: each pass evaluates F at the current
    ''' Xguess and lets Root2N replace Xguess and advance N. The loop ends when N is 0 (converged,
    ''' |F| ≤ ErrorTol) or negative (stopped). With StepSize 0, Root2N chooses its own first step.
    ''' </summary>
    Public Shared Function RootFinder(F As RootFindFn, Xguess As Double, Xmin As Double, Xmax As Double, Optional StepSize As Double = 0.0, Optional ErrorTol As Double = 0.000001) As Double

        Dim N As Integer
        Dim D(15) As Double
        Dim MaxIter As Integer = 100

        N = 1 'beginning of the iterations
        D(1) = Xmin                                             'store the minimum X value
        D(2) = Xmax                                             'store the maximum X value
        D(3) = StepSize                                         'store the initial stepsize
        ' The target Yset is 0, so Root2N takes the raw F value as the residual.
        D(4) = 0                                                'store the Yset value
        D(5) = ErrorTol                                         'store the error tolerance 
        ' A zero saved slope makes the first step use StepSize or Root2N's default rather than a
        ' Newton step.
        D(6) = 0                                                'store the number from the previous iteration.
        Do
            ' F is evaluated at the X that Root2N last proposed, and Root2N writes its next
            ' proposal back into Xguess through its ByRef parameter.
            Root2N(N, Xguess, F(Xguess), D, MaxIter)
        Loop Until N <= 0

        If N < 0 Then
            Select Case N
                ' −8 means the next step would move X by no more than round-off, and the current
                ' Xguess is returned without error even though |F| has not met ErrorTol.
                Case -8 'Do nothing

                Case -1 : Throw New IndexOutOfRangeException("Improper bounds in Root2N")

                Case -2 : Throw New InvalidOperationException("Max iteration exceeded in Root2N")

                Case -3 : Throw New IndexOutOfRangeException("Lower bound exceeded in Root2N")

                Case -4 : Throw New IndexOutOfRangeException("Upper bound exceeded in Root2N")

                Case -5 : Throw New InvalidOperationException("Converged to a minimum point in Root2N")

                Case -6 : Throw New InvalidOperationException("Repeated X due to external adjustment of X in Root2N")

                Case -7 : Throw New InvalidOperationException("Y is not changing in Root2N")

                Case Else : Throw New InvalidOperationException($"Unexpected Iter result {N} in Root2N")
            End Select

        End If

        ' On N = 0 this is the point whose residual met the tolerance; on −8 it is the last point
        ' plus a step no larger than the X tolerance.
        Return Xguess

    End Function

    'Reverse-communication root finder for F(X)=Yset, based on
    ' NUMERICAL CALCULATION OF ROOT OF
    ' NON-LINEAR AND NON-MONOTONIC EQUATIONS
    ' CONVERGENCE CRITERIA AND A NEW ALGORITHM
    'USAGE-- CALL Root2N(ITER, Xset, Y, DPARAM, MAXITER)
    'ITER   is an integer variable, which must be
    '      initialized to one (1) prior to the first call
    '      to Root2N
    'Xset   is the next X value to try on return from
    '      Root2N.  If the program has converged (ITER=0 on
    '      return), then Xset is to be regarded as the root
    '      of the equation,F(X)=Y
    'Y      is the value of the function which is calculated
    '      for the current value of Xset
    'DPARAM is a double precision array which holds parameters
    '      used by the routine (indices 1 to 15).
    'DPARAM(1) is the minimum useful value of X.
    'DPARAM(2) is the maximum useful value of X.
    'DPARAM(3) is the desired initial step size.
    'DPARAM(4) is the Yset value.
    'DPARAM(5) is the tolerance on Y.
    'DPARAM(6) holds the slope from the previous search.
    'DPARAM(7) through (15) are used as work arrays for Root2N.
    'No values used by Root2N should be disturbed by the user
    '         between calls to Root2N.
    Private Shared Sub Root2N(ByRef ITER As Integer, ByRef X As Double, Y As Double, ByRef D() As Double, MAXIT As Integer)

        'EPS is approximately the smallest number E > 0 such that, to the accuracy of the computer
        ' arithmetic, 1+E > 1. Stored as static variable to save recalculating it.
        Static EPS As Double = 0

        Dim ABSSTP As Boolean
        Dim Slot As Integer

        Dim XUP As Double, XLOW As Double, XDIFF As Double
        Dim Slope As Double, SOLD As Double, SNEW As Double
        Dim TOLX As Double, XPREG As Double, SAVE As Double, DABS As Double
        Dim YDIFF As Double

        Dim IB10P, IBS, IES, ISAVE As Integer
        Dim TEST, TOLY, DALPH, DTCHK, YMAX As Double
        Dim DUMM, DUMM1, DUMM2 As Double
        Dim Slope2, SignA, SignB, S1, S2, SDIFF, SSUM As Double
        Dim XFAR, YFAR, SFAR As Double
        Dim QA, QB, YVERT, DISC, ROOT2, XSPAN As Double
        'XUP is the upper bound on X
        'XLOW is the lower bound for X
        'XDIFF is the interval width for X
        'Slope is the secant slope df/dX
        'SOLD is the slope to be saved for the next search
        'SNEW is the slope saved from the previous search
        'XPREG is the last x value
        'TOLX is the tolerance on X, TOLY the tolerance on Y.
        'SAVE is the step to take for X.
        'DABS is the maximum allowed step
        'YDIFF is the difference between Y and Yset

        If EPS <= 0 Then
            ' Finds the machine epsilon once per process by halving until 1 + EPS rounds to 1.
            ' With 64-bit doubles, 2·EPS is about 2.2e-16, so the 2^-46 floor of about 1.42e-14 is
            ' what takes effect.
            EPS = 1
            Do
                EPS = EPS * 0.5
                TEST = 1 + EPS
            Loop While TEST <> 1
            EPS = Math.Max(2 * EPS, 1.4210854715202004E-14)  'not less than 2^-46
        End If
        ' The bounds may be given in either order.
        XLOW = Math.Min(D(1), D(2))
        XUP = Math.Max(D(1), D(2))
        DALPH = D(3)
        DABS = Math.Abs(DALPH)
        TOLY = Math.Max(Math.Abs(D(5)), EPS)

        ' A step size that is zero or nearly so means no step limit, so DABS becomes 1e30.
        If DABS <= EPS Then DABS = 1.0E+30
        ' Steps no larger than TOLX count as no movement; at X = 0, TOLX is 0.
        TOLX = EPS * Math.Abs(X)
        ' ITER is 1 on the first call and reads 2 from here on; it counts calls and is compared
        ' with MAXIT at the end.
        ITER += 1
        XPREG = X
        ' YDIFF is the residual at the X passed in, which becomes XPREG.
        YDIFF = Y - D(4)
        SNEW = D(6)
        SOLD = 1.0E+30
        SAVE = 0.0
        ABSSTP = True

        ' A fresh start runs on the first call and whenever D(7), the stored previous residual, is
        ' 0. That happens after the first call only moved X into range, or after a clamp to a
        ' bound cleared D(7).
        If ITER <= 2 Or D(7) = 0 Then
            'Initialize variables for start of new root search with Root2n
            For Slot = 7 To 15 Step 2
                ' Step 2 clears the odd slots D(7) to D(15): the stored residuals and the packed
                ' counters.
                D(Slot) = 0
            Next

            'IB10P = bounds test type
            'IBS   = bounds test type at start of iterative root find
            'IES   = count of iterations without improvement
            'D(13) is the residual with minimum magnitude
            'D(14) is the X value for which there is a minimum residual
            D(13) = YDIFF
            D(14) = XPREG

            IB10P = 0
            IBS = 0
            IES = 0

            'Do a quick bounds check only at start of root find
            If XLOW >= XUP Then
                ' Equal bounds leave no room to search: ITER −1, which RootFinder throws as
                ' improper bounds.
                ITER = -1
                GoTo StoreState
            End If

            If X < XLOW Or X > XUP Then
                ' Retry starting at X value closest and return
                X = Math.Min(Math.Max(XLOW, X), XUP)
                ' A start outside the bounds is moved to the nearest bound and returned for
                ' evaluation; D(7) stays 0, so the next call starts afresh from there.
                SAVE = X - XPREG
                GoTo StoreState
            End If

            SAVE = 0.0

            ' A previous slope between EPS and 1e30 gives a Newton step −YDIFF/SNEW. At a bound, a
            ' Newton step pointing outward goes straight to the bound checks, which report −3 or
            ' −4 unless the residual is already within tolerance.
            If Math.Abs(SNEW) < 1.0E+30 And Math.Abs(SNEW) > EPS Then
                'Newton step with the slope from the previous search
                SAVE = -YDIFF / SNEW
                If X <= XLOW And SAVE <= 0.0 Or X >= XUP And SAVE >= 0.0 Then GoTo CheckStep
            ElseIf Math.Abs(YDIFF) > TOLY Then
                'initial step is DPARAM(3)
                If Math.Abs(DALPH) >= 1.0E+30 Or Math.Abs(DALPH) <= EPS Then DALPH = FtnSign(0.01 * (Math.Abs(X) + 0.01), DALPH)
                ' Without a usable slope, a StepSize of 0 or 1e30 and more is replaced by
                ' 0.01·(|X| + 0.01) carrying StepSize's sign, positive for 0. Example: X = 5 gives
                ' 0.0501.
                SAVE = DALPH
            End If

            ' Begin convergence tests.
            If Math.Abs(YDIFF) <= TOLY Then
                ' A start already within tolerance converges with no step.
                ITER = 0
            Else
                ' The first step is at least 0.001·|X| and at least 1e-6, then capped at DABS.
                ' Example: X = 5 and SAVE 0.0001 grows to 0.005.
                SAVE = FtnSign(Math.Max(Math.Abs(SAVE), Math.Max(0.001 * Math.Abs(X), 0.000001)), SAVE)
                If Math.Abs(SAVE) > DABS Then
                    SAVE = FtnSign(DABS, SAVE)
                End If
                DABS = 2 * Math.Abs(SAVE)
                X = XPREG + SAVE
                ' If the step would leave the bounds, its sign is turned toward the midpoint of
                ' the bounds.
                If X < XLOW Or X > XUP Then SAVE = FtnSign(SAVE, 0.5 * (XLOW + XUP) - XPREG)
            End If

        Else
            'Root2n already started, continue with iterative search.

            'Set iteration variables
            ISAVE = VbInt(D(15))

            ' Unpacks the counters stored at StoreState as IES·100 + IBS·10 + IB10P.
            IES = ISAVE \ 100
            IBS = CInt(ISAVE / 10 Mod 10)
            IB10P = ISAVE Mod 10

            ' YMAX is the larger of the last two stored residuals, and at least 100.
            YMAX = Math.Max(Math.Abs(D(7)), Math.Max(Math.Abs(D(9)), 100.0))

            If Math.Abs(YDIFF) > 1000 * YMAX Then
                'The residual is far larger than before: retreat towards the previous X.
                If YDIFF * FtnSign(1.0, D(7)) < 0 And (D(11) = 0 Or Math.Abs(XPREG - D(8)) < Math.Abs(D(12) - D(8))) Then
                    D(11) = YDIFF
                    D(12) = XPREG
                End If

                ' Moves three quarters of the way back to the previous point. ABSSTP False keeps
                ' the stored history unchanged, so the outlier never enters a fit.
                SAVE = 0.75 * (D(8) - XPREG)
                ABSSTP = False
            Else

                'Take action depending on the ratio of the absolute values of current and prior residual values.
                If Math.Abs(YDIFF) > 0.8 * Math.Abs(D(13)) Then
                    'Current residual is not much smaller than the best one, this is bad!!!
                    IES = IES + 1
                ElseIf IES > 0 Then
                    'Current residual is smaller than the best one, this is good!!!
                    IES -= 1
                End If

                'Save the smallest residual.
                If Math.Abs(YDIFF) < Math.Abs(D(13)) Then
                    ' D(13) and D(14) track the smallest residual seen and its X.
                    D(13) = YDIFF
                    D(14) = XPREG
                End If

                If YDIFF <> 0 Then

                    ' Landing on the last point, or on the one before it, means X was changed
                    ' between calls or the search is cycling: ITER −6.
                    If XPREG = D(8) Or D(9) <> 0 And XPREG = D(10) Then
                        ITER = -6
                    ElseIf Math.Abs(YDIFF - D(7)) <= EPS * (Math.Abs(YDIFF) + Math.Abs(D(7))) Then
                        'Y is not changing: push the step further
                        If Math.Abs(YDIFF) > TOLY Then
                            If D(11) <> 0 Then
                                ' Flat Y with a bracket: go half way to the bracketing point.
                                SAVE = 0.5 * (D(12) - XPREG)
                                D(8) = XPREG
                                ABSSTP = False
                            ElseIf ITER >= 15 Or ITER >= 6 And D(9) = 0 Then
                                ' Flat Y without a bracket gives up after 15 calls, or after 6
                                ' while only two points are stored.
                                ITER = -7
                            Else
                                ' Otherwise the last step is doubled, to at least 0.001·|X|, to
                                ' reach a region where Y changes.
                                SAVE = 2.0 * (XPREG - D(8))
                                SAVE = FtnSign(Math.Max(0.001 * Math.Abs(XPREG), Math.Abs(SAVE)), SAVE)
                                D(8) = XPREG
                                ABSSTP = False
                            End If
                        End If
                    Else
                        ' With only two points, the smaller residual is swapped into the current
                        ' slot so the next step starts from the better point.
                        If D(9) = 0 And Math.Abs(D(7)) < Math.Abs(YDIFF) Then
                            ' Swap current and previous X and Y values.
                            DUMM = D(7)
                            D(7) = YDIFF
                            YDIFF = DUMM
                            DUMM = D(8)
                            D(8) = XPREG
                            XPREG = DUMM
                        End If

                        ' DTCHK is the smallest X spacing trusted for a slope, 1e-4·max(|X|,
                        ' 0.001).
                        DTCHK = Math.Max(EPS, 0.0001) * Math.Max(Math.Abs(XPREG), 0.001)

                        'A sign change brackets the root: remember the bracketing point.
                        If YDIFF * FtnSign(1.0, D(7)) < 0 Then
                            ' A sign change between the current and previous residuals stores the
                            ' previous point as the bracket in D(11) and D(12), opposite in sign
                            ' to the current residual.
                            D(11) = D(7)
                            D(12) = D(8)
                        End If

                        ' When the search stalls (more than 20 calls or 4 non-improving steps)
                        ' while a bracket exists and X is farther from it than 20 % of the span
                        ' from D(10) to D(12), all fits are skipped and the step goes to Bisect.
                        If Not ((ITER > 20 Or IES >= 4) And D(11) <> 0 And Math.Abs(XPREG - D(12)) > 0.2 * Math.Abs(D(10) - D(12))) Then

                            ' At most once per search (while IBS is 0), after three non-improving
                            ' steps, if X lies between the older points and the bracket and is
                            ' close to the bracket, X jumps to the bracketing point and the
                            ' bracket is cleared.
                            If IES >= 3 And IBS = 0 And D(11) <> 0 AndAlso Math.Abs(XPREG - D(12)) < 0.5 * Math.Abs(D(10) - D(12)) AndAlso (XPREG < D(8) And XPREG < D(10) And XPREG > D(12) Or XPREG > D(8) And XPREG > D(10) And XPREG < D(12)) Then
                                'Jump to the bracketing point.
                                D(11) = 0
                                SAVE = D(12) - XPREG
                                IES = 0
                                IBS = IBS + 1
                                If Math.Abs(YDIFF) < Math.Abs(D(7)) Then
                                    D(13) = YDIFF
                                    D(14) = XPREG
                                Else
                                    D(13) = D(7)
                                    D(14) = D(8)
                                End If
                                GoTo CheckStep
                            End If

                            ' Slope is the secant through the current and last points.
                            XDIFF = D(8) - XPREG
                            Slope = (D(7) - YDIFF) / XDIFF

                            If D(9) <> 0 Then
                                'Three points are available: estimate the slopes by secants.
                                Slope2 = (D(9) - D(7)) / (D(10) - D(8))
                                SignA = FtnSign(1.0, D(8) - XPREG)
                                SignB = FtnSign(1.0, D(10) - D(8))
                                ' S1 and S2 are the secant slopes of the two adjoining pairs in X
                                ' order, so a sign change between them means the three points are
                                ' not monotonic.
                                If SignA = SignB Then
                                    S1 = (D(7) - YDIFF) / (D(8) - XPREG)
                                    S2 = (D(9) - D(7)) / (D(10) - D(8))
                                ElseIf SignA = -SignB Then
                                    S1 = (YDIFF - D(7)) / (XPREG - D(8))
                                    S2 = (D(9) - YDIFF) / (D(10) - XPREG)
                                Else
                                    S1 = (D(9) - YDIFF) / (D(10) - XPREG)
                                    S2 = (D(7) - D(9)) / (D(8) - D(10))
                                End If
                                SDIFF = Math.Abs(S2 - S1)
                                SSUM = Math.Abs(S1) + Math.Abs(S2)
                                ' IB10P 1 marks the function as non-monotonic until a fresh start.
                                If S1 * S2 <= 0 Then
                                    IB10P = 1
                                End If

                                YFAR = 0
                                ' Slopes that differ by more than half their combined size, with
                                ' no sign change, lead to a step through the far point D(10).
                                If IB10P = 0 AndAlso SDIFF > 0.5 * SSUM Then
                                    XFAR = D(10)
                                    YFAR = D(9)
                                    SFAR = Slope2
                                End If

                                If YFAR <> 0 Then
                                    ' SFAR becomes YDIFF minus the far point's residual rescaled
                                    ' by Slope/Slope2, and the step is a secant from XPREG toward
                                    ' XFAR on those values. The step is kept only if it moves more
                                    ' than TOLX and does not pass the bracket.
                                    SFAR = YDIFF - YFAR * Slope / SFAR
                                    If Not (D(11) = 0 And SFAR * (YDIFF - YFAR) <= 0) Then
                                        SAVE = -YDIFF * (XPREG - XFAR) / SFAR
                                        X = XPREG + SAVE
                                        If Not (D(11) <> 0 And SAVE * (X - D(12)) >= 0) AndAlso Math.Abs(X - XPREG) > TOLX Then GoTo CheckStep
                                    End If
                                End If

                                If SDIFF > 0.00001 * SSUM Then
                                    'Quadratic fit through the three points
                                    QA = (Slope2 - Slope) / (D(10) - XPREG)
                                    ' QA is the curvature and QB the slope at XPREG of the
                                    ' parabola through the three points, so the residual after a
                                    ' step s is YDIFF + QB·s + QA·s².
                                    QB = Slope + QA * (XPREG - D(8))
                                    ' SAVE is the step to the vertex, and YVERT the residual
                                    ' there.
                                    SAVE = -0.5 * QB / QA
                                    YVERT = SAVE * (QA * SAVE + QB) + YDIFF
                                    If FtnSign(1.0, QA) = FtnSign(1.0, YVERT) Then
                                        'The extremum does not cross zero
                                        If D(11) <> 0 Then GoTo Bisect
                                        ' A parabola whose extremum has the same sign as its
                                        ' curvature never reaches zero. With a bracket the step
                                        ' goes to Bisect, for a monotonic function it falls back
                                        ' to the secant, and otherwise it goes to the vertex with
                                        ' IB10P set to 2.
                                        If IB10P = 0 Then GoTo SecantStep
                                        IB10P = 2
                                        SOLD = 0.0
                                        ' If the vertex residual is within half of TOLY of the
                                        ' current one, the search sits at a minimum of |Y| that is
                                        ' not a root: ITER −5.
                                        If Math.Abs(YVERT - YDIFF) <= 0.5 * TOLY Then ITER = -5
                                        GoTo CheckStep
                                    End If

                                    ' DISC is 1 − 4·QA·YDIFF/QB², the scaled discriminant of the
                                    ' parabola.
                                    DISC = 1 - 4 * (QA / QB) * (YDIFF / QB)
                                    If DISC >= 0 Then
                                        ' ROOT2 is the root of larger size, and SAVE =
                                        ' YDIFF/(QA·ROOT2) is the other one from the product of
                                        ' roots, which avoids cancellation; SAVE is the root
                                        ' nearer XPREG.
                                        ROOT2 = -(1 + Math.Sqrt(DISC)) * 0.5 * (QB / QA)
                                        SAVE = YDIFF / ROOT2 / QA
                                        ' With a bracket, the step is whichever root lands
                                        ' strictly between XPREG and the bracket, or else 90 % of
                                        ' the way to the bracket.
                                        If D(11) <> 0 Then
                                            XSPAN = D(12) - XPREG
                                            If SAVE * XSPAN <= 0 And ROOT2 * XSPAN <= 0 Then GoTo Bisect
                                            If SAVE * XSPAN > 0 And SAVE * (XPREG + SAVE - D(12)) < 0 Then
                                                ' The smaller root lands inside the bracket: SAVE stands.
                                            ElseIf ROOT2 * XSPAN > 0 And ROOT2 * (XPREG + ROOT2 - D(12)) < 0 Then
                                                SAVE = ROOT2
                                            Else
                                                SAVE = 0.9 * (D(12) - XPREG)
                                            End If
                                        End If
                                        X = XPREG + SAVE
                                        If Math.Abs(X - XPREG) > TOLX Then
                                            If Math.Abs(XDIFF) > DTCHK Then
                                                ' SOLD becomes the parabola's slope at the new X, or
                                                ' the secant slope if the outer points are too close
                                                ' together, and 0 if its sign disagrees with the
                                                ' secant; it reaches the next search through D(6).
                                                SOLD = Slope
                                                If Math.Abs(D(8) - D(10)) > DTCHK Then
                                                    SOLD = QB + 2 * QA * SAVE
                                                    If FtnSign(1.0, Slope) * SOLD <= 0 Then
                                                        SOLD = 0.0
                                                    End If
                                                End If
                                            End If
                                            GoTo CheckStep
                                        End If
                                    End If
                                End If
                            End If

' Plain secant step −YDIFF/Slope.
SecantStep:
                            'Secant step
                            If Math.Abs(XDIFF) > DTCHK Then SOLD = Slope
                            If YDIFF = D(7) Then
                                If D(11) <> 0 Then GoTo Bisect
                                ITER = -7
                                SAVE = 0.0
                            End If
                            SAVE = -YDIFF / Slope
                            X = XPREG + SAVE
                            ' A secant step too small to move X while Y has not converged is
                            ' widened to 4·TOLX, or, with a bracket, to at least 1/16 of the
                            ' distance to it.
                            If Math.Abs(X - XPREG) <= TOLX And Math.Abs(YDIFF) > TOLY Then
                                If D(11) = 0 Then
                                    SAVE = FtnSign(4 * TOLX, SAVE)
                                Else
                                    SAVE = FtnSign(Math.Max(Math.Abs(SAVE), 0.0625 * Math.Abs(D(12) - X)), SAVE)
                                End If
                                X = XPREG + SAVE
                            End If
                            If D(11) = 0 Then GoTo CheckStep
                            ' A step toward the bracket that would reach or pass it is cut to 90 %
                            ' of the distance, unless Y has already converged.
                            If SAVE * (D(12) - XPREG) > 0 Then
                                If SAVE * (D(12) - X) > 0 OrElse Math.Abs(YDIFF) <= TOLY Then GoTo CheckStep
                                SAVE = FtnSign(0.9 * Math.Abs(D(12) - XPREG), SAVE)
                                X = XPREG + SAVE
                                GoTo CheckStep
                            End If
                        End If

Bisect:
                        'Step towards the bracketing point
                        IES = Math.Max(IES - 3, 0)
                        If Math.Abs(D(11)) < 0.01 * Math.Abs(YDIFF) Then
                            SAVE = 0.75 * (D(12) - XPREG)
                        ElseIf 0.01 * Math.Abs(D(11)) > Math.Abs(YDIFF) Then
                            SAVE = 0.25 * (D(12) - XPREG)
                        Else
                            SAVE = 0.5 * (D(12) - XPREG)
                        End If
                    End If

                End If

            End If

        End If

' All step choices meet here; a converged residual cancels the step, so X stays at XPREG.
CheckStep:
        'Convergence tests.
        If Math.Abs(YDIFF) <= TOLY Then SAVE = 0.0

        ' A step longer than DABS is limited to DABS beyond the span of XPREG, D(8) and D(10),
        ' counting only points whose residual is stored, and IES is reset.
        If Math.Abs(SAVE) > DABS Then
            'Limit the step to DABS beyond the points already visited.
            IES = 0
            DUMM1 = XPREG + SAVE
            DUMM = XPREG
            DUMM2 = XPREG
            If D(7) <> 0 Then
                DUMM = Math.Max(DUMM, D(8))
                DUMM2 = Math.Min(DUMM2, D(8))
            End If
            If D(9) <> 0 Then
                DUMM = Math.Max(DUMM, D(10))
                DUMM2 = Math.Min(DUMM2, D(10))
            End If
            SAVE = Math.Min(Math.Max(DUMM2 - DABS, DUMM1), DUMM + DABS) - XPREG

        End If

        'Make sure X value is within bounds
        X = XPREG + SAVE

        'Bound checks
        If X <= XLOW Then
            ' Already at the lower bound and pushed lower again gives ITER −3; in either case X is
            ' clamped to XLOW.
            If XPREG <= XLOW Then
                'X was already at low bound!!  Serious problem...the search
                'wants to go lower, but we're already at the minimum allowed X. !!
                ITER = -3
            End If
            ' If the stored previous point is at or past the bound, clearing D(7) makes the next
            ' call start afresh.
            If D(8) <= XLOW Then D(7) = 0
            X = XLOW
        End If

        If X >= XUP Then
            If XPREG >= XUP Then
                'X was already at high bound!  Serious problem...the search
                'wants to go higher, but we're already at the maximum allowed X. !!
                ITER = -4
            End If
            If D(8) >= XUP Then D(7) = 0
            X = XUP
        End If

        'Keep the slope for the next search, unless it has changed sign.
        If SOLD <> 1.0E+30 Then

            ' Carries a slope to the next search through D(6): SOLD replaces an unset SNEW, and
            ' becomes 0 if its sign differs from SNEW.
            If Math.Abs(SNEW) <= EPS Or Math.Abs(SNEW) >= 1.0E+30 Then
                SNEW = SOLD
            End If

            If FtnSign(1.0, SNEW) * SOLD <= 0 Then
                SOLD = 0.0
            End If
            SNEW = SOLD
        End If

        ' Only normal steps shift the history; retreat and push steps leave D(7) to D(10) as they
        ' were.
        If ABSSTP And ITER > 0 Then
            'Shift the stored points: D(9)/D(10) get the previous point,
            'D(7)/D(8) the current residual and X.
            D(9) = D(7)
            D(10) = D(8)
            D(7) = YDIFF
            D(8) = XPREG
        End If

        If Math.Abs(YDIFF) <= TOLY Then

            ITER = 0

        ElseIf Math.Abs(X - XPREG) <= TOLX And ITER > 0 Then

            ' A step no larger than TOLX without convergence ends the search with −8, which
            ' RootFinder accepts.
            ITER = -8
        End If

        ' ITER counts calls, so more than MAXIT calls gives −2.
        If ITER > MAXIT Then ITER = -2

        If ITER < 0 Then
            ' Stop codes other than the two bound codes and −8 discard the carried slope.
            If ITER <> -3 And ITER <> -4 And ITER <> -8 Then
                SNEW = 0.0
            End If
        End If

        D(6) = SNEW

StoreState:
        ' The packing relies on IBS and IB10P staying single digits: IB10P is at most 2, and IBS
        ' is incremented only while it is 0.
        D(15) = IES * 100 + IBS * 10 + IB10P

    End Sub

    ''' <summary>
    ''' Returns |A| with the sign of B, with B = 0 counting as positive. Example: FtnSign(3, −0.1) =
    ''' −3.
    ''' </summary>
    Private Shared Function FtnSign(A As Double, B As Double) As Double
        If B >= 0.0 Then
            FtnSign = Math.Abs(A)
        Else
            FtnSign = -Math.Abs(A)
        End If
    End Function

    ''' <summary>
    ''' Returns Int(X), the largest integer not greater than X, as an Integer.
    ''' </summary>
    ''' <param name="X">The number to take the integer portion of. Must be within the bounds of an Integer.</param>
    ''' <returns>Integer portion of <paramref name="X"/>.</returns>
    ''' <exception cref="ArgumentOutOfRangeException">The value is outside the bounds of an Integer</exception>
    Private Shared Function VbInt(X As Double) As Integer

        If X > Integer.MaxValue Or X < Integer.MinValue Then
            Throw New ArgumentOutOfRangeException(NameOf(X), $"Argument out of range for VbInt, must be between {Integer.MinValue} and {Integer.MaxValue}.")
        End If

        ' Int rounds toward negative infinity, so −1.5 gives −2; the range check comes first, so
        ' CInt cannot overflow.
        Return CInt(Int(X))
    End Function
End Class
