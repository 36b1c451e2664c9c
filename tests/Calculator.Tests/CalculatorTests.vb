''' <summary>
''' Checks the plug-in end to end through ICalculator.Calculate: each test builds a run with
''' RunBuilder, calculates it and asserts on the returned ResultContext. The tests follow the
''' numbered jobs: the calibration line and its figures, runs with no data or with failing
''' calibrators, the early-Ct filter, the Kminus, Bminus and PC1 controls, and sample concentrations
''' by biomaterial. The last test runs the host on the shipped run file and checks the text it
''' prints. Many tests share AssertResult to check the error flag, the English message and, when
''' given, the numeric result.
''' </summary>
Public Class CalculatorTests
    ''' <summary>
    ''' NaN in a Ct argument means the channel gave no Ct.
    ''' </summary>
    Private Const U As Double = RunBuilder.U

    ' Job 1: Green and Yellow on Ct = 40 − 3.32·lg C, Orange on Ct = 38 − 3.4·lg C.
    <Fact>
    Public Sub CalibratorsGiveAChartAndTheRunFiguresPerChannel()
        ' Ksg1 stands for 100000 copies (lg 5) and Ksg2 for 1000 (lg 3) on every channel. So the
        ' Green line has slope (23.4 − 30.04)/(5 − 3) = −3.32 and B = 23.4 + 3.32·5 = 40, and the
        ' Orange line has slope (21 − 27.8)/2 = −3.4 and B = 21 + 3.4·5 = 38.
        Dim result = New RunBuilder().Reagent("Ksg1", 23.4, 23.4, 21.0).Reagent("Ksg1", 23.4, 23.4, 21.0).
            Reagent("Ksg2", 30.04, 30.04, 27.8).Reagent("Ksg2", 30.04, 30.04, 27.8).Calculate()

        Assert.Equal(E_RunStatus.RunOK, result.RunStatus)
        ' The expected efficiencies match 10^(−1/K) − 1 to three places: K −3.32 gives 1.0008,
        ' expected as 1.001, and K −3.4 gives 0.9684, expected as 0.968.
        For Each channel In {("Green", -3.32, 40.0, 1.001), ("Yellow", -3.32, 40.0, 1.001), ("Orange", -3.4, 38.0, 0.968)}
            Dim chart = result.Graphs("Chart" & channel.Item1).Components
            Dim line = CType(chart("CalibrationLine"), GraphComponents.GraphLine)
            ' The chart's line is compared to nine places, while the run figures below must be
            ' exactly equal.
            Assert.Equal(channel.Item2, line.K, 9)
            Assert.Equal(channel.Item3, line.B, 9)
            ' There is one point for each calibrator repeat: two Ksg1 and two Ksg2.
            Assert.Equal(4, CType(chart("CalibrationPoints"), GraphComponents.GraphPoints).Points.Count)
            Dim figures = result.AdditionalMixResults("Mix1").ChannelResults(channel.Item1).Results
            Assert.Equal(channel.Item2, figures("K"))
            Assert.Equal(channel.Item3, figures("B"))
            Assert.Equal(channel.Item4, figures("Efficiency"))
            ' Four points on one straight line give a correlation of exactly 1.
            Assert.Equal(1.0, figures("Corrcoef"))
        Next
        Dim points = CType(result.Graphs("ChartOrange").Components("CalibrationPoints"), GraphComponents.GraphPoints).Points
        ' X is the lg of the calibrator's concentration and Y is its Ct, in the order the repeats
        ' were added.
        Assert.Equal({5.0, 5.0, 3.0, 3.0}, points.Select(Function(p) p.X))
        Assert.Equal({21.0, 21.0, 27.8, 27.8}, points.Select(Function(p) p.Y))
        ' Every calibrator repeat is judged on both ResMl and ResLg, and a good one carries the OK
        ' message.
        For Each calibrator In result.ReagentResults("Ksg1").Concat(result.ReagentResults("Ksg2"))
            Assert.False(calibrator.TestResults("ResMl").IsError)
            Assert.Equal("ControlOKMessageEng", calibrator.TestResults("ResLg").ErrorMessage1)
        Next
    End Sub

    ' Job 3
    <Fact>
    Public Sub RunWithoutDeterminedCtFailsWithNoData()
        ' Every reagent and the sample have only undetermined Ct values, so the run has no data at
        ' all.
        Dim result = New RunBuilder().Reagent("Ksg1", U, U, U).Reagent("Ksg2", U, U, U).Reagent("Kminus", U, U, U).
            Reagent("Bminus", U, U, U).Reagent("PC1", U, U, U).Sample("Plasma", U, U, U).Calculate()

        Assert.Equal(E_RunStatus.CommonFail, result.RunStatus)
        Assert.Equal("NoDataErrorMessageEng", result.ErrorMessage1)
        Assert.Equal("NoDataErrorMessageRus", result.ErrorMessage2)
        ' With no data, no reagent or sample results are produced.
        Assert.Empty(result.ReagentResults)
        Assert.Empty(result.SamplesResults)
    End Sub

    ' Job 2
    <Fact>
    Public Sub UndeterminedCalibratorCtFailsTheRunWhileControlsAndSamplesAreStillJudged()
        ' The first Ksg1 repeat lacks a Yellow Ct, Kminus has a Yellow Ct of 31 on the CMV
        ' channel, and the Plasma sample has a Yellow and an Orange Ct.
        Dim result = New RunBuilder().Reagent("Ksg1", 23.4, U, 23.4).Reagent("Ksg1", 23.4, 23.4, 23.4).Reagent("Ksg2", 30.04, 30.04, 30.04).
            Reagent("Kminus", U, 31.0, U).Sample("Plasma", U, 30.04, 26.72).Calculate()

        Assert.Equal(E_RunStatus.CommonFail, result.RunStatus)
        Assert.Equal("CalibratorsFailureMessageEng", result.ErrorMessage1)
        Assert.Equal("CalibratorsFailureMessageRus", result.ErrorMessage2)
        ' Only the repeat with the missing Ct fails; the other Ksg1 repeat keeps the OK message.
        AssertResult(result.ReagentResults("Ksg1")(0).TestResults("ResMl"), True, "CalibratorFailureMessageEng")
        AssertResult(result.ReagentResults("Ksg1")(1).TestResults("ResMl"), False, "ControlOKMessageEng")
        ' The Kminus message names the channel binding with FailurePos appended, and the
        ' undetermined Orange adds nothing to it.
        AssertResult(result.ReagentResults("Kminus")(0).TestResults("ResMl"), True, "ContaminationMessageEng (CMV+)")
        Dim sample = result.SamplesResults(0)
        ' A failed calibration leaves the sample unflagged but without a number: both its result
        ' and its CMV concentration are NaN.
        AssertResult(sample.TestResults("ResMl"), False, "")
        ' This is checked directly because AssertResult skips the value whenever it is NaN.
        Assert.Equal(Double.NaN, CType(sample.TestResults("ResMl"), DigitalTestResult).Result)
        Assert.Equal(Double.NaN, sample.AdditionalResults("ResY_CMV"))
    End Sub

    ' Job 2: calibrators at one concentration give no calibration line.
    <Fact>
    Public Sub CalibratorsAtOneConcentrationFailTheRun()
        ' All points share one x, lg 5, so no line can be fitted and every repeat fails.
        Dim result = New RunBuilder().Reagent("Ksg1", 23.4, 23.4, 21.0).Reagent("Ksg1", 23.4, 23.4, 21.0).Calculate()

        Assert.Equal(E_RunStatus.CommonFail, result.RunStatus)
        Assert.Equal("CalibratorsFailureMessageEng", result.ErrorMessage1)
        For Each calibrator In result.ReagentResults("Ksg1")
            AssertResult(calibrator.TestResults("ResMl"), True, "CalibratorFailureMessageEng")
        Next
    End Sub

    ' Job 2: the first failing test of slope, correlation, low and high efficiency is reported,
    ' and a failing channel is not hidden by the channels after it.
    <Theory>
    <InlineData(23.4, 0.98, 0.9, 1.1, "CalibratorFailureMessageEng")>
    <InlineData(30.04, 1.5, 1.5, 1.1, "R2FailureMessageEng")>
    <InlineData(30.04, 0.98, 1.5, 0.5, "EfLowFailureMessageEng")>
    <InlineData(30.04, 0.98, 0.9, 0.5, "EfHighFailureMessageEng")>
    Public Sub CalibrationStatisticsFailBothCalibratorsWithTheFirstFailingTest(ByVal greenKsg2Ct As Double, ByVal corrCoefMin As Double, ByVal effMin As Double, ByVal effMax As Double, ByVal expected As String)
        ' Ksg1 is 23.4 on every channel, and Ksg2 is 30.04 on every channel but Green. Row by row:
        ' a Green Ksg2 of 23.4 makes the Green slope 0; a CorrCoefMin of 1.5 cannot be met; an
        ' EffMin of 1.5 is above the efficiency of about 1.001; an EffMax of 0.5 is below it. Rows
        ' two and three both set EffMin 1.5, so in row two the earlier correlation test is the one
        ' reported.
        Dim result = New RunBuilder().Setting("CorrCoefMin", corrCoefMin).Setting("EffMin", effMin).Setting("EffMax", effMax).
            Reagent("Ksg1", 23.4, 23.4, 23.4).Reagent("Ksg2", greenKsg2Ct, 30.04, 30.04).Calculate()

        Assert.Equal(E_RunStatus.CommonFail, result.RunStatus)
        Assert.Equal("CalibratorsFailureMessageEng", result.ErrorMessage1)
        For Each calibrator In result.ReagentResults("Ksg1").Concat(result.ReagentResults("Ksg2"))
            ' Every calibrator repeat, Ksg1 and Ksg2 alike, carries the same message on both
            ' tests.
            AssertResult(calibrator.TestResults("ResMl"), True, expected)
            AssertResult(calibrator.TestResults("ResLg"), True, expected)
        Next
    End Sub

    ' Job 4: a Ct at its own channel's minimum is discarded, one above it is kept.
    <Fact>
    Public Sub EarlyCtIsDiscardedBeforeTheControlsAreJudged()
        ' The first Kminus has each Ct exactly at its channel's minimum, so all of them are
        ' dropped and the control is clean. The second keeps Green 5.5, which is above 5, but
        ' loses Yellow 5.5, which is below 6, leaving Glob+ only.
        Dim result = New RunBuilder().Setting("MinCtParam", "Green=5; Yellow=6; Orange=7").Calibrated().
            Reagent("Kminus", 5.0, 6.0, 7.0).Reagent("Kminus", 5.5, 5.5, U).Calculate()

        AssertResult(result.ReagentResults("Kminus")(0).TestResults("ResMl"), False, "ControlOKMessageEng")
        AssertResult(result.ReagentResults("Kminus")(1).TestResults("ResMl"), True, "ContaminationMessageEng (Glob+)")

        ' A channel that the setting does not name is left unfiltered.
        result = New RunBuilder().Setting("MinCtParam", "Green=5; Yellow=6").Calibrated().Reagent("Kminus", 5.0, 6.0, 7.0).Calculate()
        ' Green 5 and Yellow 6 are dropped, and Orange 7 stays because no minimum is named for it.
        ' A VKO signal alone is flagged without setting the error.
        AssertResult(result.ReagentResults("Kminus")(0).TestResults("ResMl"), False, "ContaminationMessageEng (VKO+)")
    End Sub

    ' Job 4 with job 3: the filter runs before the run is checked for data.
    <Fact>
    Public Sub RunWhoseEveryCtIsEarlyHasNoData()
        ' A minimum of 40 on every channel drops every Ct in the run: calibrators, controls and
        ' sample alike.
        Dim result = New RunBuilder().Setting("MinCtParam", "Green=40; Yellow=40; Orange=40").Calibrated().Sample("Plasma", U, 30.04, 26.72).Calculate()

        Assert.Equal(E_RunStatus.CommonFail, result.RunStatus)
        Assert.Equal("NoDataErrorMessageEng", result.ErrorMessage1)
    End Sub

    ' Job 5
    <Fact>
    Public Sub KminusSignalGivesContaminationAndOnlyNonVkoChannelsSetTheError()
        ' The three Kminus repeats have no signal, Green and Orange, and Orange only.
        Dim result = New RunBuilder().Calibrated().Reagent("Kminus", U, U, U).Reagent("Kminus", 31.0, U, 28.0).Reagent("Kminus", U, U, 28.0).Calculate()

        Dim kminus = result.ReagentResults("Kminus")
        AssertResult(kminus(0).TestResults("ResMl"), False, "ControlOKMessageEng")
        ' Both channels with a signal are listed, joined by a comma, and only Green, the non-VKO
        ' channel, sets the error.
        AssertResult(kminus(1).TestResults("ResMl"), True, "ContaminationMessageEng (Glob+, VKO+)")
        ' The Russian message uses each channel's ChannelBinding2 in place of ChannelBinding1.
        Assert.Equal("ContaminationMessageRus (GlobR+, VKOR+)", kminus(1).TestResults("ResLg").ErrorMessage2)
        AssertResult(kminus(2).TestResults("ResMl"), False, "ContaminationMessageEng (VKO+)")
    End Sub

    ' Job 6
    <Fact>
    Public Sub BminusMustKeepYellowUndetermined()
        ' The Plasma sample gives the run a fluid sample, and Bminus is expected to show the VKO
        ' on Orange and nothing on Yellow.
        Dim result = New RunBuilder().Calibrated().Sample("Plasma", U, 30.04, 26.72).
            Reagent("Bminus", U, U, 25.0).Reagent("Bminus", U, 31.0, U).Calculate()

        AssertResult(result.ReagentResults("Bminus")(0).TestResults("ResMl"), False, "ControlOKMessageEng")
        ' A Yellow Ct is contamination (CMV+), and alongside it the missing VKO Ct is listed with
        ' FailureNeg, the "-" sign.
        AssertResult(result.ReagentResults("Bminus")(1).TestResults("ResMl"), True, "ContaminationMessageEng (CMV+, VKO-)")
    End Sub

    ' Job 6: Green matters with cellular samples, the VKO (at or below CVKO) with fluids.
    <Theory>
    <InlineData("Plasma", U, U, U, "ResMl", False, "BminusVKOCommentEng")>
    <InlineData("Plasma", U, U, 30.0, "ResMl", False, "ControlOKMessageEng")>
    <InlineData("Plasma", 31.0, U, 25.0, "ResMl", False, "ControlOKMessageEng")>
    <InlineData("WholeBlood", 31.0, U, U, "ResLg", False, "ContaminationMessageEng (Glob+)")>
    <InlineData("WholeBlood Plasma", 31.0, U, 25.0, "ResMl", True, "BminusVKOCommentEng (Glob+)")>
    Public Sub BminusIsJudgedByTheBiomaterialsOfTheSamples(ByVal biomaterials As String, ByVal green As Double, ByVal yellow As Double, ByVal orange As Double, ByVal test As String, ByVal isError As Boolean, ByVal message As String)
        ' Every sample added has Green 23.4, Yellow 30.04 and Orange 26.72, so only the
        ' biomaterials change between rows.
        Dim run = New RunBuilder().Calibrated().Reagent("Bminus", green, yellow, orange)
        For Each biomaterial In biomaterials.Split(" "c)
            run.Sample(biomaterial, 23.4, 30.04, 26.72)
        Next

        ' In the Plasma rows, a missing VKO gives only the VKO comment, an Orange Ct of 30 (equal
        ' to CVKO) passes, and Green 31 is ignored. WholeBlood alone reports Green 31 as Glob+
        ' without an error. With both groups, Green 31 sets the error under the VKO comment.
        AssertResult(run.Calculate().ReagentResults("Bminus")(0).TestResults(test), isError, message)
    End Sub

    ' Job 7
    <Fact>
    Public Sub PositiveControlOutsideItsBoundsIsReordered()
        ' The WholeBlood and Plasma samples give the run both biomaterial groups. The first PC1
        ' stands for Glob 100000, CMV 1000 and VKO 10000; the second moves Yellow to 23.4, so CMV
        ' rises to 100000.
        Dim result = New RunBuilder().Calibrated().Sample("WholeBlood", 23.4, 30.04, U).Sample("Plasma", U, 30.04, 26.72).
            Reagent("PC1", 23.4, 30.04, 26.72).Reagent("PC1", 23.4, 23.4, 26.72).Calculate()

        Dim inside = result.ReagentResults("PC1")(0), outside = result.ReagentResults("PC1")(1)
        AssertResult(inside.TestResults("ResLg"), False, "", 3.3)
        AssertResult(inside.TestResults("ResMl"), False, "", 10)
        ' ResLg 5.3 is above Pc1LgMax 4 and ResMl 1000 is above Pc1CMax 50, so both results carry
        ' the reorder comment along with their values.
        AssertResult(outside.TestResults("ResLg"), True, "SampleReorderCommentEng", 5.3)
        AssertResult(outside.TestResults("ResMl"), True, "SampleReorderCommentEng", 1000)
    End Sub

    ' Job 7: the bounds are exclusive.
    <Fact>
    Public Sub PositiveControlOnABoundIsReordered()
        ' The default PC1 that RunBuilder adds gives exactly ResLg 3.3 and ResMl 10, so these
        ' settings put both results on a bound.
        Dim result = New RunBuilder().Setting("Pc1LgMin", 3.3).Setting("Pc1CMax", 10.0).Calibrated().
            Sample("WholeBlood", 23.4, 30.04, U).Sample("Plasma", U, 30.04, 26.72).Calculate()

        AssertResult(result.ReagentResults("PC1")(0).TestResults("ResLg"), True, "SampleReorderCommentEng", 3.3)
        AssertResult(result.ReagentResults("PC1")(0).TestResults("ResMl"), True, "SampleReorderCommentEng", 10)
    End Sub

    ' Job 8
    <Fact>
    Public Sub SamplesGetTheirConcentrationsByBiomaterialGroup()
        ' The WholeBlood sample is judged on ResLg and the Plasma sample on ResMl. Each result
        ' also carries the per-channel concentrations and Ct values.
        Dim result = New RunBuilder().Calibrated().Sample("WholeBlood", 23.4, 30.04, U).Sample("Plasma", U, 30.04, 26.72).Calculate()

        Dim cellular = result.SamplesResults(0), fluid = result.SamplesResults(1)
        AssertResult(cellular.TestResults("ResLg"), False, "", 3.3)
        ' The undetermined Orange Ct gives NaN for the VKO concentration rather than a missing
        ' key.
        Assert.Equal({1000.0, 100000.0, Double.NaN}, {cellular.AdditionalResults("ResY_CMV"), cellular.AdditionalResults("ResG_Glob"), cellular.AdditionalResults("ResO_VKO")})
        Assert.Equal(23.4, cellular.AdditionalMixResults("Mix1").ChannelResults("Green").Results("Ct"))
        AssertResult(fluid.TestResults("ResMl"), False, "", 10)
        ' The fluid sample has no Green Ct, so its Glob concentration is NaN.
        Assert.Equal({1000.0, Double.NaN, 10000.0}, {fluid.AdditionalResults("ResY_CMV"), fluid.AdditionalResults("ResG_Glob"), fluid.AdditionalResults("ResO_VKO")})
        Assert.Equal(26.72, fluid.AdditionalMixResults("Mix1").ChannelResults("Orange").Results("Ct"))
    End Sub

    ' Job 8: the coefficient set and linear range of Plasma_1, Plasma_0_2 and the rest.
    <Theory>
    <InlineData("Plasma", 30.04, 10, E_DigitalResultPrefix.None)>
    <InlineData("Plasma_0_2", 30.04, 20, E_DigitalResultPrefix.None)>
    <InlineData("Plasma_1", 30.04, 50, E_DigitalResultPrefix.None)>
    <InlineData("Plasma", 36.68, 5, E_DigitalResultPrefix.Less)>
    <InlineData("Plasma_1", 36.68, 7, E_DigitalResultPrefix.Less)>
    <InlineData("Plasma_0_2", 23.4, 600, E_DigitalResultPrefix.More)>
    Public Sub FluidSampleIsClampedToTheLinearRangeOfItsCoefficientSet(ByVal biomaterial As String, ByVal yellow As Double, ByVal expected As Double, ByVal prefix As E_DigitalResultPrefix)
        ' The expected values match CMV copies · CoeffA / CoeffB for the biomaterial's coefficient
        ' set. Yellow 30.04 is 1000 copies: 1000·1/100 = 10 for Plasma, 20 with CoeffA_0_2 and 50
        ' with CoeffA_1. Yellow 36.68 is 10 copies, giving 0.1 or 0.5, which is raised to LinMin 5
        ' or 7 with Less. Yellow 23.4 is 100000 copies, giving 2000, which is cut to LinMax 600
        ' with More.
        Dim result = New RunBuilder().Calibrated().Sample(biomaterial, U, yellow, 26.72).Calculate()

        Dim resMl As DigitalTestResult = result.SamplesResults(0).TestResults("ResMl")
        Assert.Equal(expected, resMl.Result)
        Assert.Equal(prefix, resMl.Prefix)
    End Sub

    ' Job 8: the VKO must come at or below CVKO in a fluid sample.
    <Theory>
    <InlineData(30.0, False)>
    <InlineData(30.5, True)>
    <InlineData(U, True)>
    Public Sub FluidSampleWithALateOrMissingVkoIsReordered(ByVal orange As Double, ByVal reorder As Boolean)
        ' CVKO 30 is compared with the Orange Ct: 30 passes, while a later 30.5 and an
        ' undetermined VKO are reordered.
        Dim result = New RunBuilder().Calibrated().Sample("Plasma", U, 30.04, orange).Calculate()

        AssertResult(result.SamplesResults(0).TestResults("ResMl"), reorder, If(reorder, "VKOReorderCommentEng", ""))
    End Sub

    ' Job 8: too little cellular material.
    <Fact>
    Public Sub CellularSampleBelowCGlobMinIsReordered()
        ' Green 33.36 stands for 100 copies, under CGlobMin 1000, and the ResLg value is still
        ' given.
        Dim result = New RunBuilder().Calibrated().Sample("WholeBlood", 33.36, 30.04, U).Calculate()

        AssertResult(result.SamplesResults(0).TestResults("ResLg"), True, "VKOReorderCommentEng", 6.3)
    End Sub

    ' Job 9: the start, on the shipped run file.
    <Fact>
    Public Sub HostRunsTheRunFileThroughThePlugIn()
        ' Main writes to Console.Out, so its output is captured, and the original writer is put
        ' back even if Main throws.
        Dim output As New IO.StringWriter, original = Console.Out
        Console.SetOut(output)
        Try
            Assert.Equal(0, Host.Program.Main({IO.Path.Combine(AppContext.BaseDirectory, "run.json")}))
        Finally
            Console.SetOut(original)
        End Try

        ' Print writes with WriteLine, so splitting on Environment.NewLine gives one entry for
        ' each printed line.
        Dim lines = output.ToString().Split(Environment.NewLine)
        Assert.Equal("Run: RunOK; ; ", lines(0))
        ' Only membership is checked, not order: every listed line must be among the printed ones.
        ' "Run: RunOK; ; " shows that both error messages are empty.
        Assert.Subset(lines.ToHashSet(), New HashSet(Of String) From {"Ksg1 2", "Ksg2 2", "Kminus 1", "Bminus 1", "PC1 1", "Sample 4",
            "  ResMl: Less 7, error False; ; ", "Mix1 Orange: B 40.1, Efficiency 0.988, K -3.35, Corrcoef 0.9999",
            "ChartOrange: K -3.35, B 40.1; points (5, 23.4) (5, 23.3) (3, 30) (3, 30.1)"})
    End Sub

    ''' <summary>
    ''' The value defaults to NaN to mean no check, so a NaN result cannot be asserted through this
    ''' method.
    ''' </summary>
    Private Shared Sub AssertResult(ByVal result As TestResult, ByVal isError As Boolean, ByVal message1 As String, Optional ByVal value As Double = Double.NaN)
        Assert.Equal(isError, result.IsError)
        Assert.Equal(message1, result.ErrorMessage1)
        If Not Double.IsNaN(value) Then Assert.Equal(value, CType(result, DigitalTestResult).Result)
    End Sub
End Class
