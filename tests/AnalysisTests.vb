''' <summary>
''' Runs the built program end to end on generated input text and checks the rows it writes to
''' sett.txt and epp.txt against row counts, times, trends and closed-form results. Two helpers
''' build the input, one for two clay layers under caller-given stage lines and one for equal layers
''' under a single instant load. A third helper computes the primary settlement that the equal-layer
''' tests expect. Each stage yields 39 rows whose first column is the time in days, so the row
''' indices below follow from the stage count.
''' </summary>
Public Class AnalysisTests
    ''' <summary>
    ''' Output times are in days, so a ramp ending at 0.5 y is expected at 0.5 × 365.24 = 182.62.
    ''' </summary>
    Private Const DaysPerYear As Double = 365.24

    ' Two ramped stages: 40 from 0 y for 2 y, then 20 from 2 y for 3 y, both ramped over 0.5 y.
    Private Shared ReadOnly TwoRampedStages As String() = {"40 0.5 2 40 0", "60 0.5 3 20 2"}

    ' Two clay layers with drains and creep under the given stage lines; output depths 2 and 5.
    Private Shared Function TwoLayerInput(drainFlagOfLayer0 As Integer, stages As String()) As String
        ' The stage count line is taken from stages.Length, so it always agrees with the stage
        ' lines that follow. drainFlagOfLayer0 changes only the fifth field of the first drain
        ' line.
        Return String.Join(vbLf,
            "2 1 2",
            "4 8 18 0 1.2 2.5 1",
            "3 6 17 0 1.5 2.4 1",
            "0.03 0.3 0.03 0.06 0.01",
            "0.02 0.25 0.02 0.04 0.008",
            stages.Length.ToString(),
            String.Join(vbLf, stages),
            "20 1 10",
            "1.5 0.05 3 3 " & drainFlagOfLayer0 & " 0 1",
            "1.5 0.05 3 3 1 0 1",
            "2", "2 5",
            "3", "0 1 1",
            "0") & vbLf
    End Function

    ' Equal layers (one layer 4 m thick in 8 sublayers by default) under an instant load of 50 for
    ' 5 y, drained at the top, with drains 1000 m apart so that their term vanishes.
    Private Shared Function EqualLayersInput(kv As Double, creepIndex As Double, Optional layerCount As Integer = 1, Optional layerLine As String = "4 8 18 0 1 2.5 1") As String
        ' kv and the creep index are written with the invariant culture, so the text uses a
        ' decimal point whatever the machine's culture.
        Dim soilLine As String = "0.03 0.3 " & kv.ToString(CultureInfo.InvariantCulture) & " 0.06 " & creepIndex.ToString(CultureInfo.InvariantCulture)
        ' The layer, soil and drain lines are each repeated layerCount times, matching the count
        ' in the first field of the first line.
        Return String.Join(vbLf,
            layerCount & " 1 2",
            String.Join(vbLf, Enumerable.Repeat(layerLine, layerCount)),
            String.Join(vbLf, Enumerable.Repeat(soilLine, layerCount)),
            "1",
            "50 0 5 50 0",
            "20 1 10",
            String.Join(vbLf, Enumerable.Repeat("1000 0.05 1 1 1 0 0", layerCount)),
            "2", "1 3",
            "3", "0 0 0",
            "0") & vbLf
    End Function

    ' The primary settlement of that ground from the strain rule, 0.5 λ/v log10((σ0 + q)/σ0) over
    ' its 0.5 m sublayers, with σ0 at mid-sublayer as Main sets it: 2.1, 6.2, 10.3, ...
    Private Shared Function EqualLayersPrimarySettlement(load As Double, Optional sublayers As Integer = 8) As Double
        Dim settlement As Double = 0
        For sublayer As Integer = 0 To sublayers - 1
            ' Sublayer 0 under a load of 50 adds 0.06 × log10(52.1 / 2.1) ≈ 0.0837.
            Dim stress0 As Double = 2.1 + 4.1 * sublayer
            settlement += 0.5 * 0.3 / 2.5 * Math.Log10((stress0 + load) / stress0)
        Next
        Return settlement
    End Function

    <Fact>
    Public Sub AnalysisOfOneProfileGivesSettlementAndPorePressureRows()
        Dim result As ProgramRun = ProgramRunner.Run(TwoLayerInput(1, TwoRampedStages))

        Assert.Equal(0, result.ExitCode)
        Assert.Equal(78, result.Sett.Length)
        Assert.Equal(78, result.Epp.Length)
        Assert.All(result.Sett, Sub(row) Assert.Equal(5, row.Length))
        Assert.All(result.Epp, Sub(row) Assert.Equal(3, row.Length))
        Assert.DoesNotContain(result.Sett.Concat(result.Epp).SelectMany(Function(row) row), Function(value) Double.IsNaN(value))
        ' The first row falls at 0.001 y (0.36524 days), row 7 at the end of the 0.5 y ramp and
        ' row 77 at 5 y.
        Assert.Equal(0.001 * DaysPerYear, result.Sett(0)(0), 6)
        Assert.Equal(0.5 * DaysPerYear, result.Sett(7)(0), 6)
        Assert.Equal((2 + 3) * DaysPerYear, result.Sett(77)(0), 6)
        Assert.Equal(result.Sett.Select(Function(row) row(0)), result.Epp.Select(Function(row) row(0)))
        For row As Integer = 1 To 77
            Assert.True(result.Sett(row)(1) >= result.Sett(row - 1)(1), "the total settlement falls at row " & (row + 1))
        Next
        ' The pore pressure rises over each ramp (rows 1-8 and 40-47) and is near 0 at the end of
        ' each stage (rows 39 and 78).
        For Each firstRow As Integer In {0, 39}
            For row As Integer = firstRow + 1 To firstRow + 7
                Assert.True(result.Epp(row)(1) > result.Epp(row - 1)(1), "no rise at row " & (row + 1))
                Assert.True(result.Epp(row)(2) > result.Epp(row - 1)(2), "no rise at row " & (row + 1))
            Next
        Next
        ' Rows 38 and 77 end the two stages, where the pore pressure must lie within 1% of that
        ' stage's increment, that is 0.4 and 0.2.
        Assert.InRange(result.Epp(38)(1), 0, 0.01 * 40)
        Assert.InRange(result.Epp(77)(1), 0, 0.01 * 20)
    End Sub

    <Fact>
    Public Sub FiveStagesRunOnTwoLayers()
        Dim result As ProgramRun = ProgramRunner.Run(TwoLayerInput(1, {"30 0 1 30 0", "60 0 1 30 1", "90 0 2 30 2", "110 0 3 20 4", "130 0 2 20 7"}))

        Assert.Equal(195, result.Sett.Length)
        Assert.Equal(195, result.Epp.Length)
        Assert.DoesNotContain(result.Sett.Concat(result.Epp).SelectMany(Function(row) row), Function(value) Double.IsNaN(value))
        Dim increments As Double() = {30, 30, 30, 20, 20}
        For stage As Integer = 0 To 4
            ' Stage s fills rows 39s to 39s + 38, so stage 2 runs from row 78 to row 116.
            Dim firstRow As Integer = 39 * stage, lastRow As Integer = firstRow + 38
            Assert.True(result.Epp(firstRow)(1) > If(stage = 0, 0, result.Epp(firstRow - 1)(1)), "no rise at the start of stage " & stage)
            Assert.InRange(result.Epp(lastRow)(1), 0, 0.1 * increments(stage))
            ' From the second stage on, the settlement at each stage's end must exceed that at the
            ' previous stage's end.
            If stage > 0 Then Assert.True(result.Sett(lastRow)(1) > result.Sett(lastRow - 39)(1), "no more settlement by the end of stage " & stage)
        Next
    End Sub

    <Fact>
    Public Sub PorePressureMatchesTerzaghisSeries()
        Dim load As Double = 50, height As Double = 4, kv As Double = 0.03, years As Double = 5
        Dim result As ProgramRun = ProgramRunner.Run(EqualLayersInput(kv, 0.01))

        ' mv is backed out of the expected primary settlement of the 4 m layer, and cv follows
        ' from kv and mv for use in the series.
        Dim mv As Double = EqualLayersPrimarySettlement(load) / (load * height)
        Dim cv As Double = kv / (mv * 10)
        Dim final As Double() = result.Epp(38)
        Assert.Equal(years * DaysPerYear, final(0), 6)
        For Each column As Integer In {1, 2}
            Dim depth As Double = If(column = 1, 1, 3)
            Dim expected As Double = 0
            ' 201 terms of Terzaghi's series for a layer drained at the top only, with M = π(2k +
            ' 1)/2, taken at depths 1 and 3, which are the two output depths of that input.
            For k As Integer = 0 To 200
                Dim bigM As Double = Math.PI * (2 * k + 1) / 2
                expected += 2 * load / bigM * Math.Sin(bigM * depth / height) * Math.Exp(-bigM * bigM * cv * years / (height * height))
            Next
            Assert.InRange(final(column), expected * 0.99, expected * 1.01)
        Next
    End Sub

    <Fact>
    Public Sub LayerWithoutCreepSettlesByItsPrimaryStrainAlone()
        ' A kv of 3, a hundred times that of the series test, together with no creep leaves the
        ' final settlement at its primary value, matched to 0.1%.
        Dim result As ProgramRun = ProgramRunner.Run(EqualLayersInput(kv:=3, creepIndex:=0))

        Assert.Equal(39, result.Sett.Length)
        Assert.DoesNotContain(result.Sett.SelectMany(Function(row) row), Function(value) Double.IsNaN(value))
        Dim expected As Double = EqualLayersPrimarySettlement(50)
        Assert.InRange(result.Sett(38)(1), expected * 0.999, expected * 1.001)
    End Sub

    <Fact>
    Public Sub TwentyLayersSettleByTheirPrimaryStrain()
        ' Twenty layers 0.5 m thick with one sublayer each continue the same stress profile, so
        ' the expected value sums 20 sublayers.
        Dim result As ProgramRun = ProgramRunner.Run(EqualLayersInput(kv:=3, creepIndex:=0, layerCount:=20, layerLine:="0.5 1 18 0 1 2.5 1"))

        Assert.Equal(39, result.Sett.Length)
        Dim expected As Double = EqualLayersPrimarySettlement(50, sublayers:=20)
        Assert.InRange(result.Sett(38)(1), expected * 0.999, expected * 1.001)
    End Sub

    <Fact>
    Public Sub ComplexEigenvaluesAbortTheAnalysisWithAMessage()
        Dim result As ProgramRun = ProgramRunner.Run(TwoLayerInput(0, TwoRampedStages), pressOkOnMessageBox:=True)

        Assert.Equal(0, result.ExitCode)
        ' ReadRows requires both files to exist, so the program still writes them, but with no
        ' rows.
        Assert.Empty(result.Sett)
        Assert.Empty(result.Epp)
    End Sub
End Class
