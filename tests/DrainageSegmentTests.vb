Public Class DrainageSegmentTests
    ' Clay 4 m / sand 1 m / clay 4 m with drains in the clay, two instant stages (40 from 0 y for
    ' 2 y, then 20 from 2 y for 3 y), output depths 2 and 7, solved in two segments: layers 0-1
    ' and layer 2.
    Private Const ThreeLayersInTwoSegments As String =
"3 1 2
4 8 18 0 1.2 2.5 1
1 2 20 0 1 2 1
4 8 18 0 1.2 2.5 1
0.03 0.3 0.03 0.06 0.01
0.01 0.1 3 3 0.01
0.03 0.3 0.03 0.06 0.01
2
40 0 2 40 0
60 0 3 20 2
20 1 10
1.5 0.05 3 3 1 0 1
1.5 0.05 3 3 0 0 1
1.5 0.05 3 3 1 0 1
2
2 7
3
0 1 2
1
0 1 2 2
"

    <Fact>
    Public Sub EachSegmentCarriesTheLoadAtItsDepthAndDrainsIt()
        Dim result As ProgramRun = ProgramRunner.Run(ThreeLayersInTwoSegments)

        Assert.Equal(0, result.ExitCode)
        Assert.Equal(78, result.Sett.Length)
        Assert.Equal(78, result.Epp.Length)
        Assert.DoesNotContain(result.Sett.Concat(result.Epp).SelectMany(Function(row) row), Function(value) Double.IsNaN(value))
        ' Row 1 and row 40 come right after the loads of 40 and 20; rows 39 and 78 end the stages.
        For Each stage In {(FirstRow:=0, Increment:=40.0), (FirstRow:=39, Increment:=20.0)}
            For Each depth As Integer In {1, 2}
                Assert.InRange(result.Epp(stage.FirstRow)(depth), 0.95 * stage.Increment, 1.05 * stage.Increment)
                Assert.InRange(result.Epp(stage.FirstRow + 38)(depth), 0, 0.01 * stage.Increment)
            Next
        Next
    End Sub
End Class
