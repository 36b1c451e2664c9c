''' <summary>
''' Builds the CalculationContext that the host hands the plug-in, and calculates it through
''' ICalculator.Calculate on a new Calculator. Every text setting holds its own name; the
''' calibrators lie on Ct = 40 − 3.32·log10(C), so Ct 23.4, 26.72, 30.04, 33.36 and 36.68 stand for
''' 100000, 10000, 1000, 100 and 10 copies.
''' </summary>
Friend Class RunBuilder
    Public Const U As Double = Double.NaN
    Private ReadOnly context As New CalculationContext

    Public Sub New()
        For Each name As String In {"NoDataErrorMessage", "ControlOKMessage", "ContaminationMessage", "CalibratorFailureMessage",
                                    "CalibratorsFailureMessage", "R2FailureMessage", "EfLowFailureMessage", "EfHighFailureMessage",
                                    "BminusVKOComment", "SampleReorderComment", "VKOReorderComment"}
            context.SerieValues(name & "Eng") = name & "Eng"
            context.SerieValues(name & "Rus") = name & "Rus"
        Next
        For Each pair In New Dictionary(Of String, Object) From {
                {"FailurePos", "+"}, {"FailureNeg", "-"}, {"CorrCoefMin", 0.98}, {"EffMin", 0.9}, {"EffMax", 1.1},
                {"CKsg1Green", 100000.0}, {"CKsg1Yellow", 100000.0}, {"CKsg1Orange", 100000.0},
                {"CKsg2Green", 1000.0}, {"CKsg2Yellow", 1000.0}, {"CKsg2Orange", 1000.0},
                {"CVKO", 30.0}, {"CGlobMin", 1000.0}, {"CoeffB", 100.0},
                {"CoeffA_0_1", 1.0}, {"LinMin0_1ME", 5.0}, {"LinMax0_1ME", 500.0},
                {"CoeffA_0_2", 2.0}, {"LinMin0_2ME", 6.0}, {"LinMax0_2ME", 600.0},
                {"CoeffA_1", 5.0}, {"LinMin_1_ME", 7.0}, {"LinMax_1_ME", 700.0},
                {"Pc1LgMin", 2.0}, {"Pc1LgMax", 4.0}, {"Pc1CMin", 5.0}, {"Pc1CMax", 50.0}}
            context.SerieValues(pair.Key) = pair.Value
        Next
        context.ChannelsInfo("Mix1") = New Dictionary(Of String, ChannelInfo) From {
            {"Green", New ChannelInfo("Green", "Glob", "GlobR", False)},
            {"Yellow", New ChannelInfo("Yellow", "CMV", "CMVR", False)},
            {"Orange", New ChannelInfo("Orange", "VKO", "VKOR", True)}}
    End Sub

    Public Function Setting(ByVal name As String, ByVal value As Object) As RunBuilder
        context.SerieValues(name) = value
        Return Me
    End Function

    ''' <summary>Adds one repeat of a reagent; NaN is an undetermined Ct.</summary>
    Public Function Reagent(ByVal name As String, ByVal green As Double, ByVal yellow As Double, ByVal orange As Double) As RunBuilder
        Dim mes As Measure = Fill(New Measure, green, yellow, orange)
        For Each values As MeasuredValues In AllValues()
            If Not values.ReagentValues.ContainsKey(name) Then values.ReagentValues(name) = New List(Of Measure)
            values.ReagentValues(name).Add(mes)
        Next
        Return Me
    End Function

    ''' <summary>Two Ksg1 and two Ksg2 repeats on the line.</summary>
    Public Function Calibrated() As RunBuilder
        Return Reagent("Ksg1", 23.4, 23.4, 23.4).Reagent("Ksg1", 23.4, 23.4, 23.4).Reagent("Ksg2", 30.04, 30.04, 30.04).Reagent("Ksg2", 30.04, 30.04, 30.04)
    End Function

    Public Function Sample(ByVal biomaterial As String, ByVal green As Double, ByVal yellow As Double, ByVal orange As Double) As RunBuilder
        Dim mes As SampleMeasure = Fill(New SampleMeasure With {.Biomaterial = biomaterial}, green, yellow, orange)
        For Each values As MeasuredValues In AllValues()
            values.Samples.Add(mes)
        Next
        Return Me
    End Function

    ''' <summary>
    ''' The plug-in needs a Bminus and a PC1: where the test gives none, a clean Bminus and a PC1 of
    ''' Glob 100000, CMV 1000 and VKO 10000 (ResLg 3.3, ResMl 10) go in.
    ''' </summary>
    Public Function Calculate() As ResultContext
        If Not context.SourceMeasuredValues.ReagentValues.ContainsKey("Bminus") Then Reagent("Bminus", U, U, 25.0)
        If Not context.SourceMeasuredValues.ReagentValues.ContainsKey("PC1") Then Reagent("PC1", 23.4, 30.04, 26.72)
        Dim calculator As ICalculator = New Calculator.Calculator()
        Return calculator.Calculate(context)
    End Function

    Private Function AllValues() As MeasuredValues()
        Return {context.SourceMeasuredValues, context.ProcessedMeasuredValues, context.FilteredMeasuredValues}
    End Function

    Private Shared Function Fill(Of T As Measure)(ByVal mes As T, ByVal green As Double, ByVal yellow As Double, ByVal orange As Double) As T
        Dim point As New MeasurePoint
        For Each ct In New Dictionary(Of String, Double) From {{"Green", green}, {"Yellow", yellow}, {"Orange", orange}}
            point.Channels(ct.Key) = New MeasureChannel
            point.Channels(ct.Key).Values("Ct") = ct.Value
        Next
        mes.Points("Mix1") = point
        Return mes
    End Function
End Class
