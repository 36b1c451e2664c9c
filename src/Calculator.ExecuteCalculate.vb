' Computes a run's end results from its filtered measurements. First, Ct values at or below the
' serie's per-channel minimums are discarded in place, and the run ends early as no data if no
' determined Ct remains. One linear regression per tag in tagArray is then fitted from the two
' calibrators and checked, and its line and extra data are written into the result. A calibrator
' failure marks the run CommonFail, but K-, B-, PC1 and every sample are still evaluated in that
' order, each receiving the succeded flag so concentrations come only from regressions that
' passed. Most data access is by reflection on the field names held in the shared arrays, so those
' strings must match the data classes' public field names exactly.
Imports CalculationLib
Imports System.Text
Imports System.Reflection
Imports NumericalMethods.Approximation

Partial Public Class Calculator
    Implements CalculationLib.ICalculator

#Region "Arrays"
    Private Shared ReadOnly tagResArray() As String = {"ResMl", "ResLg"}
    ''' <summary>
    ''' Field names inside Graphs; ExecuteCalculate pairs entry i with tagArray(i), so both arrays
    ''' must keep the same order and length.
    ''' </summary>
    Private Shared ReadOnly tagChartArray() As String = {"ChartGreen", "ChartYellow", "ChartOrange"}
    ''' <summary>
    ''' Field names of the calibrator reagents; the position i is the calibrator index passed to
    ''' AddCalibrator, and the same names are looked up in Reagents of both the run data and the end
    ''' results.
    ''' </summary>
    Private Shared ReadOnly tagCalibArray() As String = {"Ksg1", "Ksg2"}
    'ВНИМАНИЕ, игра со строками в проге!
    Private Shared ReadOnly tagCalibParamArray(,) As String = _
        {{"CKsg1Green", "CKsg1Yellow", "CKsg1Orange"}, {"CKsg2Green", "CKsg2Yellow", "CKsg2Orange"}}
    ''' <summary>
    ''' Each tag has the form Mix.Channel. SplitTag cuts it at the dot and GetLabel builds the same
    ''' form from a point and channel, so regression keys, stateMap keys and channel labels line up.
    ''' The indices tagVkoGroup1Index, tagVkoGroup2Index and tagSpecIndex select entries of this
    ''' array.
    ''' </summary>
    Private Shared ReadOnly tagArray() As String = {"Mix1.Green", "Mix1.Yellow", "Mix1.Orange"}
#End Region

#Region "ICalculator"
    Public Function ExecuteCalculate(ByVal SerieValues As SerieData, ByVal SrcRunResults As RunResultsData, _
            ByVal ProcessedRunResults As RunResultsData, ByVal FilteredRunResults As RunResultsData) As EndResultsData _
            Implements CalculationLib.ICalculator.ExecuteCalculate
        Dim endResults As New EndResultsData()
        endResults.RunStatus = CalculationLib.E_RunStatus.RunOK
        ' Runs before CheckCt and overwrites Ct values inside FilteredRunResults, so a run whose
        ' only Ct values fall at or below the minimums ends here as no data; the Boolean it
        ' returns is ignored.
        FilterCt(FilteredRunResults, SerieValues)
        If (Not CheckCt(FilteredRunResults)) Then
            endResults.RunStatus = CalculationLib.E_RunStatus.CommonFail
            endResults.RunComment1 = SerieValues.NoDataErrorMessageEng
            endResults.RunComment2 = SerieValues.NoDataErrorMessageRus
            Return endResults
        End If
        'расчет линейных регрессий
        Dim lrdict As New Dictionary(Of String, LinearRegression)()
        For Each tag As String In tagArray
            ' One empty regression per tag; AddCalibrator fills them from the calibrator
            ' measurements.
            lrdict.Add(tag, New LinearRegression())
        Next
        Dim succeded As Boolean = True
        For i As Integer = 0 To tagCalibArray.Length - 1
            ' And does not short-circuit, so AddCalibrator runs for every calibrator even after
            ' one fails, and the flag stays False once any call returns False.
            succeded = succeded And AddCalibrator(i, FilteredRunResults, lrdict, endResults, SerieValues)
        Next
        If (succeded) Then
            Dim status As CalibratorResultStatus = CalibratorResultStatus.Ok
            For i As Integer = 0 To tagArray.Length - 1
                ' Math.Max keeps the numerically largest status across the three channels, so when
                ' several channels fail, the message chosen below belongs to the status with the
                ' largest underlying value. Regression i writes into the chart line and additional
                ' channel data with the same index.
                status = Math.Max(status, GetRegressionParams(lrdict(tagArray(i)), SerieValues, GetGraphLine(endResults, tagChartArray(i)), GetChannelAdditionalResultData(endResults, tagArray(i))))
            Next
            If (status <> CalibratorResultStatus.Ok) Then
                Dim calibFailMessageEng As String = Nothing
                Dim calibFailMessageRus As String = Nothing
                'всегда пишется в калибраторы
                If (status = CalibratorResultStatus.BadSlope) Then
                    calibFailMessageEng = SerieValues.CalibratorFailureMessageEng
                    calibFailMessageRus = SerieValues.CalibratorFailureMessageRus
                ElseIf (status = CalibratorResultStatus.BadCorrelation) Then
                    calibFailMessageEng = SerieValues.R2FailureMessageEng
                    calibFailMessageRus = SerieValues.R2FailureMessageRus
                ElseIf (status = CalibratorResultStatus.EffLow) Then
                    calibFailMessageEng = SerieValues.EfLowFailureMessageEng
                    calibFailMessageRus = SerieValues.EfLowFailureMessageRus
                ElseIf (status = CalibratorResultStatus.EffHigh) Then
                    calibFailMessageEng = SerieValues.EfHighFailureMessageEng
                    calibFailMessageRus = SerieValues.EfHighFailureMessageRus
                End If

                ' The failure text goes onto every result of both calibrator reagents; a status
                ' other than the four handled above leaves both messages Nothing.
                For Each s As String In tagCalibArray
                    SetAllResults(GetReagentEndResults(endResults, s), True, calibFailMessageEng, calibFailMessageRus, BiomaterialStatus.Both)
                Next
                ' Marks the run failed below and tells every later calculation to skip
                ' concentrations.
                succeded = False
            End If
        End If
        ' Unlike the no-data case, the function does not return here: controls and samples are
        ' still evaluated, only without concentrations.
        If (Not succeded) Then
            endResults.RunStatus = CalculationLib.E_RunStatus.CommonFail
            endResults.RunComment1 = SerieValues.CalibratorsFailureMessageEng
            endResults.RunComment2 = SerieValues.CalibratorsFailureMessageRus
        End If
        ' Union of the groups of all samples; one tissue sample and one urine sample give Group1
        ' Or Group2.
        Dim bmStatus As BiomaterialStatus = CheckBiomaterials(FilteredRunResults)
        'расчет массива отрицательных контролей К-
        If (FilteredRunResults.Reagents.Kminus IsNot Nothing) Then
            ' K- is optional here and the result array is left unset when it is absent; B-, PC1
            ' and Samples below are used without a null check.
            endResults.Reagents.Kminus = New EndResultData(FilteredRunResults.Reagents.Kminus.Length - 1) {}
            For j As Integer = 0 To FilteredRunResults.Reagents.Kminus.Length - 1
                endResults.Reagents.Kminus(j) = CalculateNCA(FilteredRunResults.Reagents.Kminus(j), lrdict, succeded, bmStatus, SerieValues)
            Next
        End If

        'допустимые Ct - Нет - введен порог предельно допустимых состояний
        Dim stateMapB As New Dictionary(Of String, ChannelCheckParam)()
        Dim validCtState As CtState = CtState.Undefined
        ' When any sample is in group 1, the group 1 VKO channel of B- must stay undetermined;
        ' otherwise any state is accepted.
        If (0 = (bmStatus And BiomaterialStatus.Group1)) Then
            validCtState = CtState.Any
        Else
            validCtState = CtState.NotDetermined
        End If
        stateMapB.Add(tagArray(tagVkoGroup1Index), New ChannelCheckParam(0.0, 0.0, validCtState))
        If (0 = (bmStatus And BiomaterialStatus.Group2)) Then
            validCtState = CtState.Any
        Else
            validCtState = CtState.Low
        End If
        ' With both limits equal to CVKO, GetCtState gives Low for Ct <= CVKO and High above it,
        ' so when group 2 samples exist only a Ct at or below CVKO is accepted.
        stateMapB.Add(tagArray(tagVkoGroup2Index), New ChannelCheckParam(SerieValues.CVKO, SerieValues.CVKO, validCtState))
        ' The spec channel of B- is always required to have no Ct.
        stateMapB.Add(tagArray(tagSpecIndex), New ChannelCheckParam(0.0, 0.0, CtState.NotDetermined))
        'расчет массива отрицательных контролей групп В-
        endResults.Reagents.Bminus = New EndResultData(FilteredRunResults.Reagents.Bminus.Length - 1) {}
        For j As Integer = 0 To FilteredRunResults.Reagents.Bminus.Length - 1
            ' CalculateNCE indexes stateMapB directly, so every channel label of each B-
            ' measurement must be one of these three tags.
            endResults.Reagents.Bminus(j) = CalculateNCE(FilteredRunResults.Reagents.Bminus(j), lrdict, stateMapB, succeded, bmStatus, SerieValues)
        Next
        'расчет положительных контролей
        endResults.Reagents.PC1 = New EndResultData(FilteredRunResults.Reagents.PC1.Length - 1) {}
        For j As Integer = 0 To FilteredRunResults.Reagents.PC1.Length - 1
            ' PC1 is checked against its own Lg and C limits from the serie, while samples below
            ' pass 0.0 for all four limits.
            endResults.Reagents.PC1(j) = CalculateSample(FilteredRunResults.Reagents.PC1(j), lrdict, succeded, SerieValues.Pc1LgMin, SerieValues.Pc1LgMax, SerieValues.Pc1CMin, SerieValues.Pc1CMax, bmStatus, SerieValues)
        Next
        'расчет образцов
        endResults.Samples = New EndResultData(FilteredRunResults.Samples.Length - 1) {}
        For z As Integer = 0 To FilteredRunResults.Samples.Length - 1
            endResults.Samples(z) = CalculateSample(FilteredRunResults.Samples(z), lrdict, succeded, 0.0, 0.0, 0.0, 0.0, bmStatus, SerieValues)
        Next

        Return endResults
    End Function
#End Region

#Region "Private"
    '   SB UTILS
    Private Shared Sub Append2(ByVal sb As StringBuilder, ByVal str As String)
        ' Separates items with a comma; appending "a" then "b" gives "a, b".
        If (sb.Length > 0) Then
            sb.Append(", ")
        End If
        sb.Append(str)
    End Sub
#Region "Resolve Ct"


    '   RESOLVING Ct
    Private Shared Function IsCtDetermined(ByVal ct As Double) As Boolean
        ' NaN and both infinities count as undetermined; FilterCt relies on this by writing
        ' positive infinity.
        Return Not Double.IsInfinity(ct) AndAlso Not Double.IsNaN(ct)
    End Function
    ''' <summary>
    ''' Both bounds are inclusive: with ctmin 18 and ctmax 25, Ct 18 gives Low, 25 gives Mid and
    ''' 25.1 gives High.
    ''' </summary>
    Private Shared Function GetCtState(ByVal ct As Double, ByVal ctmin As Double, ByVal ctmax As Double) As CtState
        Dim state As CtState = CtState.Undefined
        If (Not IsCtDetermined(ct)) Then
            state = CtState.NotDetermined
        ElseIf (ct <= ctmin) Then
            state = CtState.Low
        ElseIf (ct <= ctmax) Then
            state = CtState.Mid
        Else
            state = CtState.High
        End If
        Return state
    End Function
    Private Shared Function GetLabel(ByVal mix As PointData, ByVal channel As ChannelData) As String
        Return mix.MixName & "." & channel.Info.Name
    End Function
    Private Shared Sub SplitTag(ByVal tag As String, ByRef mix As String, ByRef channel As String)
        ' A tag without a dot makes tokens(1) throw IndexOutOfRangeException; anything after a
        ' second dot is ignored.
        Dim tokens() As String = tag.Split({"."c})
        mix = tokens(0)
        channel = tokens(1)
    End Sub
    Private Shared Function GetSerieParam(ByVal serieValues As SerieData, ByVal name As String) As Object
        ' GetField returns Nothing for a name with no public field, and GetValue then throws
        ' NullReferenceException; the same holds for each reflection helper below.
        Return serieValues.GetType().GetField(name).GetValue(serieValues)
    End Function
    Private Shared Function GetTestResult(ByVal resultData As EndResultData, ByVal label As String) As TestResult
        Dim targetField As FieldInfo = resultData.GetType().GetField(label)
        Return targetField.GetValue(resultData)
    End Function
    Private Shared Function GetReagentMeasureData(ByVal runResults As RunResultsData, ByVal label As String) As MeasureData()
        Dim targetField As FieldInfo = runResults.Reagents.GetType().GetField(label)
        Return targetField.GetValue(runResults.Reagents)
    End Function
    Private Shared Function GetChannelData(ByVal md As MeasureData, ByVal tag As String) As ChannelData
        Dim mix As String = Nothing
        Dim channel As String = Nothing
        SplitTag(tag, mix, channel)
        Return md.All(mix).All(channel)
    End Function
    Private Shared Function GetReagentEndResults(ByVal endResults As EndResultsData, ByVal label As String) As EndResultData()
        Dim targetField As FieldInfo = endResults.Reagents.GetType().GetField(label)
        Return targetField.GetValue(endResults.Reagents)
    End Function
    Private Shared Sub SetReagentEndResults(ByVal endResults As EndResultsData, ByVal label As String, ByVal reagResults As EndResultData())
        Dim targetField As FieldInfo = endResults.Reagents.GetType().GetField(label)
        targetField.SetValue(endResults.Reagents, reagResults)
    End Sub
    Private Shared Function GetChannelAdditionalResultData(ByVal resultData As EndResultsData, ByVal tag As String) As ChannelForMixAdditionalResultData
        Dim mix As String = Nothing
        Dim channel As String = Nothing
        SplitTag(tag, mix, channel)
        Return resultData.AdditionalResults.Mixes.All(mix).Channels.All(channel)
    End Function
    Private Shared Function GetGraphLine(ByVal resultsData As EndResultsData, ByVal label As String) As CalculationLib.GraphComponents.GraphLine
        Dim targetField As FieldInfo = resultsData.Graphs.GetType().GetField(label)
        Dim target As Object = targetField.GetValue(resultsData.Graphs)
        ' Two reflection steps: the chart field chosen by label, then its CalibrationLine field.
        Return target.GetType().GetField("CalibrationLine").GetValue(target)
    End Function
    Private Shared Function GetGraphPoints(ByVal resultsData As EndResultsData, ByVal label As String) _
            As CalculationLib.GraphComponents.GraphPoints
        Dim targetField As FieldInfo = resultsData.Graphs.GetType().GetField(label)
        Dim target As Object = targetField.GetValue(resultsData.Graphs)
        ' Same path as GetGraphLine, ending at the CalibrationPoints field.
        Return target.GetType().GetField("CalibrationPoints").GetValue(target)
    End Function
    Private Shared Function HasCt(ByVal repeatsMeasureData() As MeasureData) As Boolean
        If repeatsMeasureData Is Nothing Then
            Return False
        End If
        ' True as soon as any repeat holds a determined Ct; a Nothing array counts as no Ct.
        For Each [single] As MeasureData In repeatsMeasureData
            If HasCt([single]) Then
                Return True
            End If
        Next
        Return False
    End Function
    Private Shared Function HasCt(ByVal measureData As MeasureData) As Boolean
        ' Skips empty points and channels; the measurement itself must not be Nothing.
        For Each point As PointData In measureData.All.Values
            If point IsNot Nothing Then
                For Each channel As ChannelData In point.All.Values
                    If channel IsNot Nothing Then
                        If IsCtDetermined(channel.Ct) Then
                            Return True
                        End If
                    End If
                Next
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' True if any sample, calibrator, B-, K- or PC1 measurement holds at least one determined Ct;
    ''' ExecuteCalculate treats False as a no-data run.
    ''' </summary>
    Private Shared Function CheckCt(ByVal FilteredRunResults As RunResultsData) As Boolean
        'check samples
        If FilteredRunResults.Samples IsNot Nothing Then
            For Each s As MeasureData In FilteredRunResults.Samples
                If HasCt(s) Then
                    Return True
                End If
            Next
        End If
        'check other reagents (except Kminus which is processed in other place)
        For Each s As String In tagCalibArray
            If HasCt(GetReagentMeasureData(FilteredRunResults, s)) Then
                Return True
            End If
        Next
        ' K- is included in this check as well.
        If HasCt(FilteredRunResults.Reagents.Bminus) OrElse HasCt(FilteredRunResults.Reagents.Kminus) Then
            Return True
        End If
        If HasCt(FilteredRunResults.Reagents.PC1) Then
            Return True
        End If
        Return False
    End Function

    '   MODIFY Ct
    Private Shared Function FilterCt(ByVal repeatsMeasureData() As MeasureData, ByVal minCt As Dictionary(Of String, Double)) As Boolean
        Dim res As Boolean = False
        If (repeatsMeasureData IsNot Nothing) Then
            For Each [single] As MeasureData In repeatsMeasureData
                ' Or does not short-circuit, so every repeat is filtered, not just the ones up to
                ' the first change.
                res = res Or FilterCt([single], minCt)
            Next
        End If
        Return res
    End Function
    Private Shared Function FilterCt(ByVal measureData As MeasureData, ByVal minCt As Dictionary(Of String, Double)) As Boolean
        Dim res As Boolean = False
        For Each point As PointData In measureData.All.Values
            If point IsNot Nothing Then
                For Each channel As ChannelData In point.All.Values
                    ' The threshold is looked up by channel name only, so one minimum applies to
                    ' that channel in every mix. A Ct equal to the minimum is discarded too. A
                    ' channel with no entry is left unfiltered.
                    If channel IsNot Nothing AndAlso IsCtDetermined(channel.Ct) AndAlso minCt.ContainsKey(channel.Info.Name) AndAlso channel.Ct <= minCt(channel.Info.Name) Then
                        ' Positive infinity makes IsCtDetermined false, so a discarded Ct is
                        ' treated as undetermined by all later steps.
                        channel.Ct = Double.PositiveInfinity
                        res = True
                    End If
                Next
            End If
        Next
        Return res
    End Function

    Private Shared Function FilterCt(ByVal FilteredRunResults As RunResultsData, ByVal SerieValues As SerieData) As Boolean
        If (SerieValues.MinCtParam Is Nothing OrElse 0 = SerieValues.MinCtParam.Length) Then 'винегрет, не было времени разбираться
            Return False
        Else
            Dim minCts As New Dictionary(Of String, Double)()
            ' The parameter is read as name=value pairs split by semicolons. For example, "A=30; B
            ' = 28;bad" yields A→30 and B→28, and "bad" is skipped. A repeated name makes
            ' Dictionary.Add throw, and Double.Parse uses the current culture and throws on a
            ' value that is not a number.
            For Each s As String In SerieValues.MinCtParam.Split({";"c})
                Dim ss() As String = s.Split({"="c})
                If (2 = ss.Length) Then
                    Dim name As String = ss(0).Trim()
                    Dim value As String = ss(1).Trim()
                    If (name.Length > 0 AndAlso value.Length > 0) Then
                        minCts.Add(name, Double.Parse(value))
                    End If
                End If
            Next
            If (0 = minCts.Count) Then
                Return False
            End If
            Dim res As Boolean = False
            Dim t As Type = FilteredRunResults.Reagents.GetType()
            ' Every public field of Reagents whose value is a MeasureData array is filtered, not
            ' only those named in the shared arrays; other field types give Nothing from TryCast
            ' and are passed over.
            For Each r As FieldInfo In t.GetFields()
                Dim m As MeasureData() = TryCast(r.GetValue(FilteredRunResults.Reagents), MeasureData())
                If (m IsNot Nothing) Then
                    res = res Or FilterCt(m, minCts)
                End If
            Next
            If (FilteredRunResults.Samples IsNot Nothing) Then
                For Each s As MeasureData In FilteredRunResults.Samples
                    res = res Or FilterCt(s, minCts)
                Next
            End If
            Return res
        End If
    End Function

    '   BIOMATERIAL STATUS
    Private Shared Function GetBiomaterialGroup(ByVal bm As E_Biomaterials) As BiomaterialStatus
        Dim res As BiomaterialStatus = BiomaterialStatus.None
        ' The two lists do not overlap, so each biomaterial maps to one group; a value in neither
        ' list stays None and adds no group.
        If (bm = E_Biomaterials.Tissue OrElse bm = E_Biomaterials.WholeBlood OrElse bm = E_Biomaterials.Other) Then
            res = BiomaterialStatus.Group1
        End If
        If (bm = E_Biomaterials.Plasma OrElse bm = E_Biomaterials.Plasma_0_2 OrElse bm = E_Biomaterials.Plasma_1 OrElse bm = E_Biomaterials.Alveolarwash OrElse bm = E_Biomaterials.Liquor OrElse _
        bm = E_Biomaterials.Urine OrElse bm = E_Biomaterials.Saliva OrElse bm = E_Biomaterials.AmnioticFluid OrElse bm = E_Biomaterials.NotDetermined) Then
            res = BiomaterialStatus.Group2
        End If
        Return res
    End Function
    Private Shared Function CheckBiomaterials(ByVal FilteredRunResults As RunResultsData) As BiomaterialStatus
        Dim res As BiomaterialStatus = BiomaterialStatus.None
        If (FilteredRunResults.Samples IsNot Nothing) Then
            For Each s As SampleMeasureData In FilteredRunResults.Samples
                res = res Or GetBiomaterialGroup(s.Biomaterial)
            Next
        End If
        Return res
    End Function
#End Region

#Region "Calculations"
    '   Расчет концентрации И1 (для контролей)
    Private Function CalculateNCA(ByVal measureData As MeasureData, ByVal regDict As Dictionary(Of String, LinearRegression), ByVal isRegressionsRight As Boolean, ByVal bm As BiomaterialStatus, ByVal serieValues As SerieData) As EndResultData
        Dim isP As Boolean = False
        Dim isN As Boolean = False
        Dim contamComment1 As New StringBuilder()
        Dim contamComment2 As New StringBuilder()
        ' Any determined Ct in a negative control counts as contamination, and the binding of
        ' every such channel is listed in the comment.
        For Each point As PointData In measureData.All.Values
            If point IsNot Nothing Then
                For Each channel As ChannelData In point.All.Values
                    If channel IsNot Nothing Then
                        If (IsCtDetermined(channel.Ct)) Then
                            ' VKO channels set isN and the others set isP. Either one switches the
                            ' comment to contamination, but only isP is passed as the flag to
                            ' CreateEndResult.
                            If (channel.Info.IsVko()) Then
                                isN = True
                            Else
                                isP = True
                            End If
                            AppendChannelBinding(contamComment1, channel.Info.ChannelBinding1, serieValues.FailurePos)
                            AppendChannelBinding(contamComment2, channel.Info.ChannelBinding2, serieValues.FailurePos)
                        End If
                    End If
                Next
            End If
        Next
        Dim cmntEng As String
        Dim cmntRus As String
        If (isP OrElse isN) Then
            cmntEng = String.Format("{0} ({1})", serieValues.ContaminationMessageEng, contamComment1.ToString())
            cmntRus = String.Format("{0} ({1})", serieValues.ContaminationMessageRus, contamComment2.ToString())
        Else
            cmntEng = serieValues.ControlOKMessageEng
            cmntRus = serieValues.ControlOKMessageRus
        End If
        Dim res As EndResultData = CreateEndResult(measureData, isP, cmntEng, cmntRus, BiomaterialStatus.Both)
        ' Concentrations are skipped when the calibration failed, leaving the additional results
        ' as CreateEndResult made them.
        If (isRegressionsRight) Then
            CalculateAdditionalResults(measureData, regDict, bm, res)
        End If
        Return res
    End Function

    '   Расчет концентрации И2 (для контролей)
    Private Function CalculateNCE(ByVal measureData As MeasureData, ByVal regDict As Dictionary(Of String, LinearRegression), ByVal stateMap As Dictionary(Of String, ChannelCheckParam), ByVal isRegressionsRight As Boolean, ByVal bm As BiomaterialStatus, ByVal serieValues As SerieData) As EndResultData
        Dim has3rdState As Boolean = False
        Dim contamComment1 As New StringBuilder()
        Dim contamComment2 As New StringBuilder()
        Dim validCtDictionary As New Dictionary(Of String, Boolean)()
        For Each point As PointData In measureData.All.Values
            If point IsNot Nothing Then
                For Each channel As ChannelData In point.All.Values
                    If channel IsNot Nothing Then
                        Dim label As String = GetLabel(point, channel)
                        ' The lookup throws KeyNotFoundException for a label missing from
                        ' stateMap.
                        Dim p As ChannelCheckParam = stateMap(label)
                        Dim state As CtState = GetCtState(channel.Ct, p.ctMin, p.ctMax)
                        ' CtState values act as bit flags, and the channel is valid when its state
                        ' is one of the states allowed by validCt.
                        Dim ctR As Boolean = (p.validCt And state) <> 0
                        validCtDictionary.Add(label, ctR)
                        ' Any invalid channel, VKO or not, puts the control in the third state,
                        ' but only non-VKO failures are listed as contamination.
                        has3rdState = has3rdState Or Not ctR
                        If (Not channel.Info.IsVko AndAlso Not ctR) Then
                            AppendChannelBinding(contamComment1, channel.Info.ChannelBinding1, serieValues.FailurePos)
                            AppendChannelBinding(contamComment2, channel.Info.ChannelBinding2, serieValues.FailurePos)
                        End If
                    End If
                Next
            End If
        Next
        ' If both the group 2 VKO channel and the spec channel are invalid, the VKO channel's
        ' binding is also listed with FailureNeg. Both labels must be present, or the dictionary
        ' throws.
        If (Not validCtDictionary(tagArray(tagVkoGroup2Index)) AndAlso Not validCtDictionary(tagArray(tagSpecIndex))) Then
            Dim pt As ChannelData = GetChannelData(measureData, tagArray(tagVkoGroup2Index))
            AppendChannelBinding(contamComment1, pt.Info.ChannelBinding1, serieValues.FailureNeg)
            AppendChannelBinding(contamComment2, pt.Info.ChannelBinding2, serieValues.FailureNeg)
        End If

        Dim cmntEng As String = serieValues.ControlOKMessageEng
        Dim cmntRus As String = serieValues.ControlOKMessageRus

        Dim is3rd As Boolean = has3rdState
        If (has3rdState) Then
            Dim add3C As Boolean = True
            cmntEng = serieValues.ContaminationMessageEng
            cmntRus = serieValues.ContaminationMessageRus
            ' A valid spec channel means only VKO channels failed, which does not mark the result.
            ' For example, with bm Group2, a valid spec channel, an invalid group 2 VKO channel
            ' and a valid group 1 VKO channel, is3rd ends False and the comment is the B- VKO
            ' comment with no bracketed list.
            If (validCtDictionary(tagArray(tagSpecIndex))) Then
                is3rd = False 'тональное различие, не должно отображаться в результате
                ' This test is also true for Both, Group2 and None, so only a run whose samples
                ' are all group 1 keeps the plain contamination message.
                If (bm <> BiomaterialStatus.Group1) Then
                    cmntEng = serieValues.BminusVKOCommentEng
                    cmntRus = serieValues.BminusVKOCommentRus
                    'если загрязнение в Г, то оно всплывет (NB!)
                    If (Not validCtDictionary(tagArray(tagVkoGroup1Index))) Then
                        ' A failed group 1 VKO channel still marks the result, and the list of
                        ' failed channels is appended.
                        is3rd = True
                    Else
                        add3C = False
                    End If

                End If
            End If
            If (add3C) Then
                cmntEng = String.Format("{0} ({1})", cmntEng, contamComment1.ToString())
                cmntRus = String.Format("{0} ({1})", cmntRus, contamComment2.ToString())
            End If

        End If
        Dim res As EndResultData = CreateEndResult(measureData, is3rd, cmntEng, cmntRus, bm)
        If (isRegressionsRight) Then
            CalculateAdditionalResults(measureData, regDict, bm, res)
        End If
        Return res
    End Function

    ''' <summary>
    ''' The spec concentration is always computed, while each VKO concentration is computed only
    ''' when samples of its biomaterial group exist; the others keep their existing values.
    ''' </summary>
    Public Sub CalculateAdditionalResults(ByVal measureData As MeasureData, ByVal regDict As Dictionary(Of String, LinearRegression), ByVal bm As BiomaterialStatus, ByVal rd As EndResultData)
        rd.AdditionalResults.ResY_CMV = CalculateC(GetChannelData(measureData, tagArray(tagSpecIndex)).Ct, regDict(tagArray(tagSpecIndex)))
        If (0 <> (bm And BiomaterialStatus.Group1)) Then
            rd.AdditionalResults.ResG_Glob = CalculateC(GetChannelData(measureData, tagArray(tagVkoGroup1Index)).Ct, regDict(tagArray(tagVkoGroup1Index)))
        End If
        If (0 <> (bm And BiomaterialStatus.Group2)) Then
            rd.AdditionalResults.ResO_VKO = CalculateC(GetChannelData(measureData, tagArray(tagVkoGroup2Index)).Ct, regDict(tagArray(tagVkoGroup2Index)))
        End If
    End Sub

    ''' <summary>
    ''' Inverts the standard curve Ct = Intercept + Slope·log10(C). For example, Ct 30, intercept 40
    ''' and slope -3.3 give 10^3.03 ≈ 1072. Math.Round rounds to the nearest integer, with ties
    ''' going to the even one.
    ''' </summary>
    Public Function CalculateC(ByVal Ct As Double, ByVal lr As LinearRegression) As Double
        ' The assert fires only in debug builds; the check below still returns 0 for a zero slope,
        ' as it does for an undetermined Ct.
        Debug.Assert(lr.Slope <> 0.0)
        If (Not IsCtDetermined(Ct) OrElse lr.Slope = 0.0) Then
            Return 0.0
        End If
        Return Math.Round(Math.Pow(10, (Ct - lr.Intercept) / lr.Slope))
    End Function
#End Region
#End Region
End Class
