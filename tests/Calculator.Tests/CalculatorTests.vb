Public Class CalculatorTests
    Private Const U As Double = RunBuilder.U

    ' Job 1: Green and Yellow on Ct = 40 − 3.32·lg C, Orange on Ct = 38 − 3.4·lg C.
    <Fact>
    Public Sub CalibratorsGiveAChartAndTheRunFiguresPerChannel()
        Dim result = New RunBuilder().Reagent("Ksg1", 23.4, 23.4, 21.0).Reagent("Ksg1", 23.4, 23.4, 21.0).
            Reagent("Ksg2", 30.04, 30.04, 27.8).Reagent("Ksg2", 30.04, 30.04, 27.8).Calculate()

        Assert.Equal(E_RunStatus.RunOK, result.RunStatus)
        For Each channel In {("Green", -3.32, 40.0, 1.001), ("Yellow", -3.32, 40.0, 1.001), ("Orange", -3.4, 38.0, 0.968)}
            Dim chart = result.Graphs("Chart" & channel.Item1).Components
            Dim line = CType(chart("CalibrationLine"), GraphComponents.GraphLine)
            Assert.Equal(channel.Item2, line.K, 9)
            Assert.Equal(channel.Item3, line.B, 9)
            Assert.Equal(4, CType(chart("CalibrationPoints"), GraphComponents.GraphPoints).Points.Count)
            Dim figures = result.AdditionalMixResults("Mix1").ChannelResults(channel.Item1).Results
            Assert.Equal(channel.Item2, figures("K"))
            Assert.Equal(channel.Item3, figures("B"))
            Assert.Equal(channel.Item4, figures("Efficiency"))
            Assert.Equal(1.0, figures("Corrcoef"))
        Next
        Dim points = CType(result.Graphs("ChartOrange").Components("CalibrationPoints"), GraphComponents.GraphPoints).Points
        Assert.Equal({5.0, 5.0, 3.0, 3.0}, points.Select(Function(p) p.X))
        Assert.Equal({21.0, 21.0, 27.8, 27.8}, points.Select(Function(p) p.Y))
        For Each calibrator In result.ReagentResults("Ksg1").Concat(result.ReagentResults("Ksg2"))
            Assert.False(calibrator.TestResults("ResMl").IsError)
            Assert.Equal("ControlOKMessageEng", calibrator.TestResults("ResLg").ErrorMessage1)
        Next
    End Sub

    ' Job 3
    <Fact>
    Public Sub RunWithoutDeterminedCtFailsWithNoData()
        Dim result = New RunBuilder().Reagent("Ksg1", U, U, U).Reagent("Ksg2", U, U, U).Reagent("Kminus", U, U, U).
            Reagent("Bminus", U, U, U).Reagent("PC1", U, U, U).Sample("Plasma", U, U, U).Calculate()

        Assert.Equal(E_RunStatus.CommonFail, result.RunStatus)
        Assert.Equal("NoDataErrorMessageEng", result.ErrorMessage1)
        Assert.Equal("NoDataErrorMessageRus", result.ErrorMessage2)
        Assert.Empty(result.ReagentResults)
        Assert.Empty(result.SamplesResults)
    End Sub

    ' Job 9: the start, on the shipped run file.
    <Fact>
    Public Sub HostRunsTheRunFileThroughThePlugIn()
        Dim output As New IO.StringWriter, original = Console.Out
        Console.SetOut(output)
        Try
            Assert.Equal(0, Host.Program.Main({IO.Path.Combine(AppContext.BaseDirectory, "run.json")}))
        Finally
            Console.SetOut(original)
        End Try

        Dim lines = output.ToString().Split(Environment.NewLine)
        Assert.Equal("Run: RunOK; ; ", lines(0))
        Assert.Subset(lines.ToHashSet(), New HashSet(Of String) From {"Ksg1 2", "Ksg2 2", "Kminus 1", "Bminus 1", "PC1 1", "Sample 4",
            "  ResMl: Less 7, error False; ; ", "Mix1 Orange: B 40.1, Efficiency 0.988, K -3.35, Corrcoef 0.9999",
            "ChartOrange: K -3.35, B 40.1; points (5, 23.4) (5, 23.3) (3, 30) (3, 30.1)"})
    End Sub
End Class
