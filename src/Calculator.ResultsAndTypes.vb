' Turns run measurements into end results. CreateEndResult is the common starting point: it blanks
' every numeric result to NaN, copies each channel's Ct into the result tree and sets the error
' state for the requested biomaterial groups. Calibrator repeats add (log10 concentration, Ct)
' points to per-channel regressions and chart lists. GetRegressionParams then grades each fitted
' line. CalculateSample derives a log value and a concentration from the additional results and
' checks them against the serie limits. Result objects are shared references that the Set helpers
' change in place, and the nested types mirror input and output as mix and channel trees.
Imports System.Text
Imports CalculationLib
Imports CalculationLib.GraphComponents
Imports NumericalMethods.Approximation

Partial Public Class Calculator
    Implements ICalculator

    ''' <summary>
    ''' Starts from a blank, error-free result and returns it unchanged when isRegressionsRight is
    ''' False. The bmGroup argument only matters for controls, because for a SampleMeasureData it is
    ''' replaced by the group of its biomaterial. The group bits decide which branches run: Group1
    ''' fills ResLg and Group2 fills ResMl.
    ''' </summary>
    Public Function CalculateSample(ByVal measureData As MeasureData, ByVal regDict As Dictionary(Of String, LinearRegression), ByVal isRegressionsRight As Boolean, ByVal lgMin As Double, ByVal lgMax As Double, ByVal cMin As Double, ByVal cMax As Double, ByVal bmGroup As BiomaterialStatus, ByVal serieValues As SerieData) As EndResultData
        Dim result As EndResultData = CreateEndResult(measureData, False, "", "", BiomaterialStatus.Both)

        If isRegressionsRight Then
            ' Any MeasureData that is not a SampleMeasureData is treated as a control. Its
            ' biomaterial stays NotDetermined, so the coefficient choice below falls to the 0_1
            ' set.
            Dim isControl As Boolean = Not TypeOf measureData Is SampleMeasureData
            Dim biomaterial As E_Biomaterials = E_Biomaterials.NotDetermined
            If Not isControl Then
                biomaterial = CType(measureData, SampleMeasureData).Biomaterial
                bmGroup = GetBiomaterialGroup(biomaterial)
            End If

            ' The AdditionalResults values read below come from this call. Any of them left at NaN
            ' fails every comparison below, so no reorder message is set and the numeric result
            ' stays NaN.
            CalculateAdditionalResults(measureData, regDict, bmGroup, result)

            ' BiomaterialStatus is tested as bit flags, so Both (3) enters this branch and the
            ' Group2 branch too.
            If (bmGroup And BiomaterialStatus.Group1) <> 0 Then
                ' Flagging the error does not stop the calculation, so ResLg can carry both an
                ' error and a computed value.
                If result.AdditionalResults.ResG_Glob < serieValues.CGlobMin Then
                    SetResultErrorAndMessage(result.ResLg, True, serieValues.VKOReorderCommentEng, serieValues.VKOReorderCommentRus)
                End If
                If result.AdditionalResults.ResG_Glob > 0 Then
                    ' Example: ResY_CMV = 5 and ResG_Glob = 1000 give 5 * 200000 / 1000 = 1000,
                    ' and log10 of that is 3.00. A ResY_CMV of 0 gives log10(0) = negative
                    ' infinity, which Math.Round keeps.
                    Dim lg As Double = Math.Round(Math.Log10(result.AdditionalResults.ResY_CMV * 200000 / result.AdditionalResults.ResG_Glob), 2)
                    ' Negative infinity is not stored, so ResLg keeps its NaN from
                    ' CreateEndResult.
                    If Not Double.IsNegativeInfinity(lg) Then result.ResLg.Result = lg
                    If isControl Then
                        ' Both bounds are exclusive, so a value equal to lgMin or lgMax is
                        ' flagged. A negative-infinity lg is also flagged here even though no
                        ' value was stored.
                        If lg <= lgMin OrElse lg >= lgMax Then
                            SetResultErrorAndMessage(result.ResLg, True, serieValues.SampleReorderCommentEng, serieValues.SampleReorderCommentRus)
                        End If
                    End If
                End If
            End If

            If (bmGroup And BiomaterialStatus.Group2) <> 0 Then
                ' Reads the Ct of the channel that tagArray designates for the Group2 check in
                ' this measurement.
                Dim ctVko As Double = GetChannelData(measureData, tagArray(tagVkoGroup2Index)).Ct
                ' AboveMin (7) is the mask NotDetermined | High | Mid, so any of those bits in the
                ' returned state sets the reorder message on ResMl. CVKO is passed as both limits.
                If (CtState.AboveMin And GetCtState(ctVko, serieValues.CVKO, serieValues.CVKO)) <> 0 Then
                    SetResultErrorAndMessage(result.ResMl, True, serieValues.VKOReorderCommentEng, serieValues.VKOReorderCommentRus)
                End If
                If result.AdditionalResults.ResO_VKO > 0 Then
                    Dim coeffA As Double
                    Dim linMin As Double
                    Dim linMax As Double
                    ' Only Plasma_1 and Plasma_0_2 have their own coefficient and linear-range
                    ' sets. Every other biomaterial, including Plasma and all controls, uses the
                    ' 0_1 set.
                    If biomaterial = E_Biomaterials.Plasma_1 Then
                        coeffA = serieValues.CoeffA_1
                        linMin = serieValues.LinMin_1_ME
                        linMax = serieValues.LinMax_1_ME
                    ElseIf biomaterial = E_Biomaterials.Plasma_0_2 Then
                        coeffA = serieValues.CoeffA_0_2
                        linMin = serieValues.LinMin0_2ME
                        linMax = serieValues.LinMax0_2ME
                    Else
                        coeffA = serieValues.CoeffA_0_1
                        linMin = serieValues.LinMin0_1ME
                        linMax = serieValues.LinMax0_1ME
                    End If

                    ' Example: ResY_CMV = 2, coeffA = 1000, CoeffB = 0.5 and ResO_VKO = 4 give 2 *
                    ' 1000 * 0.5 / 4 = 250. Math.Round with no digits rounds to a whole number,
                    ' half to even, so 2.5 becomes 2.
                    Dim concentration As Double = Math.Round(result.AdditionalResults.ResY_CMV * coeffA * serieValues.CoeffB / result.AdditionalResults.ResO_VKO)
                    result.ResMl.Result = concentration
                    If isControl Then
                        ' Controls are only checked against the exclusive range (cMin, cMax) and
                        ' are never clamped.
                        If concentration <= cMin OrElse concentration >= cMax Then
                            SetResultErrorAndMessage(result.ResMl, True, serieValues.SampleReorderCommentEng, serieValues.SampleReorderCommentRus)
                        End If
                    Else
                        ' Samples outside the linear range are clamped to the nearer limit and
                        ' marked with a prefix. For example, with linMin = 100 a value of 40 is
                        ' stored as 100 with Less. The comparisons are strict, so a value equal to
                        ' a limit is kept without a prefix.
                        If concentration < linMin Then
                            result.ResMl.Result = linMin
                            result.ResMl.Prefix = E_DigitalResultPrefix.Less
                        ElseIf concentration > linMax Then
                            result.ResMl.Result = linMax
                            result.ResMl.Prefix = E_DigitalResultPrefix.More
                        End If
                    End If
                End If
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Builds a comma-separated list of channel bindings, each followed by its sign. Starting
    ''' empty, ("Green", "+") and then ("Yellow", "-") produce "Green+, Yellow-".
    ''' </summary>
    Private Shared Sub AppendChannelBinding(ByVal errComment As StringBuilder, ByVal channelBinding As String, ByVal sign As String)
        If errComment.Length > 0 Then errComment.Append(", ")
        errComment.Append(channelBinding)
        errComment.Append(sign)
    End Sub

    ''' <summary>
    ''' Copies every non-null channel Ct into the result tree, keyed by the point's MixName and the
    ''' channel's Info.Name. The result tree only holds "Mix1" with Green, Yellow and Orange, so any
    ''' other mix or channel name throws KeyNotFoundException.
    ''' </summary>
    Public Sub FillCt(ByVal measureData As MeasureData, ByRef endResult As EndResultData)
        For Each point As PointData In measureData.All.Values
            If point IsNot Nothing Then
                For Each channel As ChannelData In point.All.Values
                    If channel IsNot Nothing Then
                        endResult.AdditionalResults.Mixes.All(point.MixName).Channels.All(channel.Info.Name).Ct = channel.Ct
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' The order matters: values are blanked before Ct is copied, and the error state and messages
    ''' are written last. Those messages are only applied to the results selected by bm.
    ''' </summary>
    Public Function CreateEndResult(ByVal measureData As MeasureData, ByVal isError As Boolean, ByVal message1 As String, ByVal message2 As String, ByVal bm As BiomaterialStatus) As EndResultData
        Dim endResult As New EndResultData
        FillAdditionalResultsWithEmptyValues(endResult)
        FillResultsWithEmptyValues(endResult)
        FillCt(measureData, endResult)
        SetEndResultErrorAndMessage(endResult, isError, message1, message2, bm)
        Return endResult
    End Function

    ''' <summary>
    ''' Only the tags in tagResArray that resolve to a DigitalTestResult are reset. TryCast skips
    ''' the others instead of throwing.
    ''' </summary>
    Public Sub FillResultsWithEmptyValues(ByRef endResult As EndResultData)
        For Each tag As String In tagResArray
            Dim res As DigitalTestResult = TryCast(GetTestResult(endResult, tag), DigitalTestResult)
            If res IsNot Nothing Then res.Result = Double.NaN
        Next
    End Sub

    ''' <summary>
    ''' NaN is the "not computed" marker, and it makes the &gt; 0 tests in CalculateSample fail
    ''' until real values are written.
    ''' </summary>
    Public Sub FillAdditionalResultsWithEmptyValues(ByRef endResult As EndResultData)
        endResult.AdditionalResults.ResG_Glob = Double.NaN
        endResult.AdditionalResults.ResY_CMV = Double.NaN
        endResult.AdditionalResults.ResO_VKO = Double.NaN
    End Sub

    ''' <summary>
    ''' A null array and null entries are skipped, so partially filled repeat arrays are accepted.
    ''' </summary>
    Public Sub SetAllResults(ByRef repeatsEndResult As EndResultData(), ByVal isError As Boolean, ByVal errorMessage1 As String, ByVal errorMessage2 As String, ByVal bm As BiomaterialStatus)
        If repeatsEndResult IsNot Nothing Then
            For Each endResult As EndResultData In repeatsEndResult
                If endResult IsNot Nothing Then SetEndResultErrorAndMessage(endResult, isError, errorMessage1, errorMessage2, bm)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Group1 maps to ResLg and Group2 maps to ResMl. Both updates the two results and None updates
    ''' neither.
    ''' </summary>
    Public Sub SetEndResultErrorAndMessage(ByRef endResult As EndResultData, ByVal isError As Boolean, ByVal errorMessage1 As String, ByVal errorMessage2 As String, ByVal bm As BiomaterialStatus)
        If (bm And BiomaterialStatus.Group1) <> 0 Then
            SetResultErrorAndMessage(endResult.ResLg, isError, errorMessage1, errorMessage2)
        End If
        If (bm And BiomaterialStatus.Group2) <> 0 Then
            SetResultErrorAndMessage(endResult.ResMl, isError, errorMessage1, errorMessage2)
        End If
    End Sub

    ''' <summary>
    ''' All three fields are overwritten together. A call with isError False still replaces the
    ''' messages, which is how OK messages are recorded.
    ''' </summary>
    Public Sub SetResultErrorAndMessage(ByRef res As TestResult, ByVal isError As Boolean, ByVal errorMessage1 As String, ByVal errorMessage2 As String)
        res.IsError = isError
        res.ErrorMessage1 = errorMessage1
        res.ErrorMessage2 = errorMessage2
    End Sub

    ''' <summary>
    ''' Copies the fit into the chart line and the channel results, then returns the first failing
    ''' check in the order slope, correlation, low efficiency, high efficiency. Efficiency is
    ''' 10^(-1/slope) - 1. For example, a slope of -3.32 gives 10^0.301 - 1 ≈ 1.0. A slope of 0
    ''' would give an efficiency of -1, but BadSlope is reported first.
    ''' </summary>
    Public Function GetRegressionParams(ByVal lineReg As LinearRegression, ByVal SerieValues As SerieData, ByRef calibrationLine As GraphLine, ByRef channelAddResults As ChannelForMixAdditionalResultData) As CalibratorResultStatus
        Dim status As CalibratorResultStatus = CalibratorResultStatus.Ok

        calibrationLine.K = lineReg.Slope
        calibrationLine.B = lineReg.Intercept
        ' The absolute value is stored, so a falling line with r = -0.99 passes a CorrCoefMin of
        ' 0.98.
        channelAddResults.Corrcoef = Math.Abs(lineReg.CorrelationCoefficient)
        channelAddResults.Efficiency = Math.Pow(10, -1 / lineReg.Slope) - 1

        If 0 = calibrationLine.K Then
            status = CalibratorResultStatus.BadSlope
        ElseIf channelAddResults.Corrcoef < SerieValues.CorrCoefMin Then
            status = CalibratorResultStatus.BadCorrelation
        ElseIf channelAddResults.Efficiency < SerieValues.EffMin Then
            status = CalibratorResultStatus.EffLow
        ElseIf channelAddResults.Efficiency > SerieValues.EffMax Then
            status = CalibratorResultStatus.EffHigh
        End If

        ' Rounding happens after the status is decided, so the checks see the unrounded values. K
        ' and B keep 3 decimals, Corrcoef keeps 4 and Efficiency keeps 3.
        channelAddResults.K = Math.Round(calibrationLine.K, 3)
        channelAddResults.B = Math.Round(calibrationLine.B, 3)
        channelAddResults.Corrcoef = Math.Round(channelAddResults.Corrcoef, 4)
        channelAddResults.Efficiency = Math.Round(channelAddResults.Efficiency, 3)

        Return status
    End Function

    ''' <summary>
    ''' For each repeat of calibrator indexCalib, adds one point per channel to that channel's
    ''' regression and chart, then stores the per-repeat results under the calibrator's tag. regDict
    ''' must hold an entry for every tagArray name. When there is no measure data, nothing is stored
    ''' and True is returned.
    ''' </summary>
    Public Function AddCalibrator(ByVal indexCalib As Integer, ByVal runResults As RunResultsData, ByVal regDict As Dictionary(Of String, LinearRegression), ByRef resultsData As EndResultsData, ByRef SerieValues As SerieData) As Boolean
        Dim allOk As Boolean = True
        Dim calibMeasures As MeasureData() = GetReagentMeasureData(runResults, tagCalibArray(indexCalib))

        If calibMeasures IsNot Nothing Then
            Dim calibResults(calibMeasures.Length - 1) As EndResultData
            For repeat As Integer = 0 To calibMeasures.Length - 1
                calibResults(repeat) = CreateEndResult(calibMeasures(repeat), False, "", "", BiomaterialStatus.Both)
                Dim isPointOk As Boolean = True
                For channel As Integer = 0 To tagArray.Length - 1
                    ' VB's And does not short-circuit, so every channel's point is added even
                    ' after an earlier channel failed. The known concentration comes from the
                    ' serie parameter named for this calibrator and channel.
                    isPointOk = isPointOk And AddCalibrationPoint(CDbl(GetSerieParam(SerieValues, tagCalibParamArray(indexCalib, channel))), GetChannelData(calibMeasures(repeat), tagArray(channel)).Ct, regDict(tagArray(channel)), GetGraphPoints(resultsData, tagChartArray(channel)))
                Next
                If isPointOk Then
                    ' A passing repeat still receives messages, with IsError False, on both
                    ' results.
                    SetEndResultErrorAndMessage(calibResults(repeat), False, SerieValues.ControlOKMessageEng, SerieValues.ControlOKMessageRus, BiomaterialStatus.Both)
                Else
                    SetEndResultErrorAndMessage(calibResults(repeat), True, SerieValues.CalibratorFailureMessageEng, SerieValues.CalibratorFailureMessageRus, BiomaterialStatus.Both)
                End If
                ' A single failed repeat makes the method return False, but every repeat is still
                ' processed and stored.
                allOk = allOk And isPointOk
            Next
            SetReagentEndResults(resultsData, tagCalibArray(indexCalib), calibResults)
        End If

        Return allOk
    End Function

    ''' <summary>
    ''' The point is added to the chart and the regression whether or not Ct was determined, and
    ''' only the return value reports that. Example: a concentration of 1000 gives X = 3. A
    ''' concentration of 0 would give X = negative infinity.
    ''' </summary>
    Public Function AddCalibrationPoint(ByVal concentration As Double, ByVal Ct As Double, ByVal lineReg As LinearRegression, ByVal graphPoints As GraphPoints) As Boolean
        Dim point As New GraphPoint
        point.X = Math.Log10(concentration)
        point.Y = Ct
        graphPoints.Points.Add(point)
        lineReg.Add(point.X, point.Y)
        Return IsCtDetermined(Ct)
    End Function

#Region "Types"

    ''' <summary>
    ''' Результаты вычисления концентрации мазков и результаты для графиков
    ''' </summary>
    ''' <remarks></remarks>
    Public Class EndResultsData
        ''' <summary>
        ''' Each sample's end results.
        ''' </summary>
        Public Samples As EndResultData()
        ''' <summary>
        ''' Per-reagent end results, filled under the reagent tags by SetReagentEndResults.
        ''' </summary>
        Public Reagents As New ReagentsEndResultsData
        Public RunStatus As E_RunStatus = New E_RunStatus
        Public RunComment1 As String
        Public RunComment2 As String
        ''' <summary>
        ''' Результаты для построения графиков (вкладка Графики)
        ''' </summary>
        ''' <remarks></remarks>
        Public Graphs As New GraphsData

        Public AdditionalResults As New RunAdditionalResultData
    End Class

    ''' <summary>
    ''' Результаты вычисления концентрации для всех реагентов
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ReagentsEndResultsData
        Public Ksg1 As EndResultData()
        Public Ksg2 As EndResultData()
        Public Kminus As EndResultData()
        Public Bminus As EndResultData()
        Public PC1 As EndResultData()
    End Class

    ''' <summary>
    ''' Результаты вычисления концентрации мазка и дополнительные результаты, если требуется
    ''' </summary>
    ''' <remarks></remarks>
    Public Class EndResultData
        ''' <summary>
        ''' Concentration result, written by the Group2 branch of CalculateSample.
        ''' </summary>
        Public ResMl As New CalculationLib.DigitalTestResult
        ''' <summary>
        ''' Log result, written by the Group1 branch of CalculateSample.
        ''' </summary>
        Public ResLg As New CalculationLib.DigitalTestResult
        Public AdditionalResults As New SampleAdditionalResultData
    End Class

    ''' <summary>
    ''' The three chart classes have the same two members, one class for each channel colour.
    ''' </summary>
    Public Class ChartGreenData
        Public CalibrationLine As New GraphLine
        Public CalibrationPoints As New GraphPoints
    End Class

    Public Class ChartYellowData
        Public CalibrationPoints As New GraphPoints
        Public CalibrationLine As New GraphLine
    End Class

    Public Class ChartOrangeData
        Public CalibrationLine As New GraphLine
        Public CalibrationPoints As New GraphPoints
    End Class

    Public Class GraphsData
        Public ChartGreen As New ChartGreenData
        Public ChartYellow As New ChartYellowData
        Public ChartOrange As New ChartOrangeData
    End Class

    ''' <summary>
    ''' Данные по серии или по номеру форматного файла (диапазоны допустимых значений, пороги обнаружения и т.д.)
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SerieData

#Region "Параметры групп 1-M1, 2-M1, 3-M1, Biochip_MI и 4-мл"

        Public MinCtParam As String

        Public AbsentChannelDataMessageRus As String
        Public AbsentChannelDataMessageEng As String

        ''' <summary>
        ''' Lower limit for the absolute correlation coefficient. GetRegressionParams uses a strict
        ''' less-than, so a value equal to the limit passes.
        ''' </summary>
        Public CorrCoefMin As Double
        ''' <summary>
        ''' EffMin and EffMax form an inclusive efficiency range, because only values strictly
        ''' outside it fail.
        ''' </summary>
        Public EffMin As Double
        Public EffMax As Double

        Public CalibratorsFailureMessageEng As String
        Public CalibratorsFailureMessageRus As String

        Public R2FailureMessageEng As String
        Public R2FailureMessageRus As String
        Public EfLowFailureMessageEng As String
        Public EfLowFailureMessageRus As String
        Public EfHighFailureMessageEng As String
        Public EfHighFailureMessageRus As String

        Public CalibratorFailureMessageEng As String
        Public CalibratorFailureMessageRus As String
        Public ControlOKMessageEng As String
        Public ControlOKMessageRus As String
        Public CalibratorOKMessageEng As String
        Public CalibratorOKMessageRus As String

#End Region

#Region "Параметры групп 1-M1, 2-M1, 3-M1 и Biochip_MI"
        Public BminusVKOCommentEng As String
        Public BminusVKOCommentRus As String
#End Region

#Region "Параметры групп 1-M1, 2-M1 и 3-M1"
        Public SampleVKOCommentEng As String
        Public SampleVKOCommentRus As String
#End Region

#Region "Параметры групп 2-M1, 3-M1 и Biochip_MI"
        Public VkoNameEng As String
        Public VkoNameRus As String
        ''' <summary>
        ''' A ResG_Glob below this value flags ResLg with the reorder comment.
        ''' </summary>
        Public CGlobMin As Double
        ''' <summary>
        ''' These coefficients are chosen by biomaterial: _1 for Plasma_1, _0_2 for Plasma_0_2, and
        ''' _0_1 for everything else. CoeffB applies to all of them.
        ''' </summary>
        Public CoeffA_0_1 As Double
        Public CoeffA_0_2 As Double
        Public CoeffA_1 As Double
        Public CoeffB As Double

        ''' <summary>
        ''' Lower and upper bounds for sample concentrations, using the same biomaterial choice as
        ''' the coefficients. Values outside them are clamped.
        ''' </summary>
        Public LinMin0_1ME As Double
        Public LinMin0_2ME As Double
        Public LinMin_1_ME As Double

        Public LinMax0_1ME As Double
        Public LinMax0_2ME As Double
        Public LinMax_1_ME As Double

        ''' <summary>
        ''' Ct limit passed to GetCtState for the Group2 channel check.
        ''' </summary>
        Public CVKO As Double

#End Region

#Region "Параметры групп 1-M1 и 2-M1"
        Public NoDataErrorMessageEng As String
        Public NoDataErrorMessageRus As String
        Public SampleReorderCommentEng As String
        Public SampleReorderCommentRus As String
        Public FailureNeg As String
        Public FailurePos As String
        Public ContaminationMessageEng As String
        Public ContaminationMessageRus As String
#End Region

        Public Pc2CMax As Double
        Public Pc1CMax As Double
        Public Pc2CMin As Double
        Public Pc1CMin As Double
        Public UseControlBplus As Double

        Public Pc1LgMin As Double
        Public Pc1LgMax As Double
        Public Pc2LgMin As Double
        Public Pc2LgMax As Double

        Public VKOReorderCommentRus As String
        Public VKOReorderCommentEng As String

        Public CKsg1Green As Double
        Public CKsg1Orange As Double
        Public CKsg1Yellow As Double
        Public CKsg2Green As Double
        Public CKsg2Orange As Double
        Public CKsg2Yellow As Double
    End Class

    ''' <summary>
    ''' Данные по каналу прогона для конкретного мазка (начальная переменная для расчета)
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ChannelData
        Public Info As ChannelInfo
        Public Ct As Double
        Public FluorescenceValues As Double()
    End Class

    ''' <summary>
    ''' Данные по точке прогона (фактически по морфотипу в фмт-файле)
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PointData
        Public MixName As String
        Public Green As ChannelData
        Public Yellow As ChannelData
        Public Orange As ChannelData

        ''' <summary>
        ''' Holds the dictionary passed to the constructor, and All returns that same instance.
        ''' </summary>
        Private _channels As Generic.Dictionary(Of String, ChannelData)
        Public ReadOnly Property All() As Generic.Dictionary(Of String, ChannelData)
            Get
                Return _channels
            End Get
        End Property

        ''' <summary>
        ''' Typed fields are set only for keys that are present and stay Nothing otherwise. A
        ''' Nothing dictionary throws at the first ContainsKey.
        ''' </summary>
        Sub New(ByVal channels As Generic.Dictionary(Of String, ChannelData))
            _channels = channels

            If _channels.ContainsKey("Green") Then
                Green = _channels.Item("Green")
            End If
            If _channels.ContainsKey("Yellow") Then
                Yellow = _channels.Item("Yellow")
            End If
            If _channels.ContainsKey("Orange") Then
                Orange = _channels.Item("Orange")
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Данные по прогону
    ''' </summary>
    ''' <remarks></remarks>
    Public Class MeasureData
        Public Mix1 As PointData
        Private _mixes As Generic.Dictionary(Of String, PointData)
        Public ReadOnly Property All() As Generic.Dictionary(Of String, PointData)
            Get
                Return _mixes
            End Get
        End Property

        ''' <summary>
        ''' Mix1 stays Nothing when the dictionary has no "Mix1" key. FillCt walks All, not Mix1.
        ''' </summary>
        Sub New(ByVal mixes As Generic.Dictionary(Of String, PointData))
            _mixes = mixes
            If _mixes.ContainsKey("Mix1") Then
                Mix1 = _mixes.Item("Mix1")
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Данные по прогону биообразца
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SampleMeasureData : Inherits MeasureData
        ''' <summary>
        ''' An unset Biomaterial reads as Urine (0), which gets the 0_1 coefficient set in
        ''' CalculateSample.
        ''' </summary>
        Public Biomaterial As E_Biomaterials
        Public Age As Double
        Public Sex As E_Sex
        Sub New(ByVal mixesDict As Generic.Dictionary(Of String, PointData))
            MyBase.New(mixesDict)

        End Sub

    End Class

    ''' <summary>
    ''' Данные по прогону реагентов
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ReagentsData
        Public Ksg1 As MeasureData()
        Public Ksg2 As MeasureData()
        Public Kminus As MeasureData()
        Public Bminus As MeasureData()
        Public PC1 As MeasureData()
    End Class

    ''' <summary>
    ''' Данные по порогу обнаружения по каналу
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RunDataForChannel
        Public Threashold As Double
    End Class

    ''' <summary>
    ''' Значения порогов обнаружения по всем каналам
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RunData
        Public Green As New RunDataForChannel
        Public Yellow As New RunDataForChannel
        Public Orange As New RunDataForChannel
    End Class

    ''' <summary>
    ''' Данные по прогону, включая прогон биообразцов и реагентов и значения порогов обнаружения
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RunResultsData
        Public Samples As SampleMeasureData()
        Public Reagents As New ReagentsData
        Public RunValues As New RunData
    End Class

    ''' <summary>
    ''' Дополнительные результаты для каналов в мазке
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SampleChannelForMixAdditionalResultData
        Public Ct As Double
    End Class

    ''' <summary>
    ''' Дополнительные результаты в мазке
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SampleMixAdditionalResultData
        Public Channels As New SampleChannelsForMixAdditionalResultData
    End Class

    ''' <summary>
    ''' Дополнительные результаты для каналов
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SampleChannelsForMixAdditionalResultData
        Public Green As New SampleChannelForMixAdditionalResultData
        Public Yellow As New SampleChannelForMixAdditionalResultData
        Public Orange As New SampleChannelForMixAdditionalResultData

        ''' <summary>
        ''' The dictionary entries are the same objects as the typed fields, so a Ct written through
        ''' All("Green") shows on Green. Replacing a field object afterwards would break that link.
        ''' </summary>
        Private _channels As Generic.Dictionary(Of String, SampleChannelForMixAdditionalResultData)
        Public ReadOnly Property All() As Generic.Dictionary(Of String, SampleChannelForMixAdditionalResultData)
            Get
                Return _channels
            End Get
        End Property

        Sub New()
            _channels = New Generic.Dictionary(Of String, SampleChannelForMixAdditionalResultData)
            _channels.Add("Green", Green)
            _channels.Add("Yellow", Yellow)
            _channels.Add("Orange", Orange)
        End Sub
    End Class


    ''' <summary>
    ''' Дополнительные результаты по мазку
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SampleMixesAdditionalResultData
        Public Mix1 As New SampleMixAdditionalResultData

        ''' <summary>
        ''' The "Mix1" entry is the Mix1 field object, so FillCt writes through this dictionary into
        ''' Mix1.
        ''' </summary>
        Private _mixes As Generic.Dictionary(Of String, SampleMixAdditionalResultData)
        Public ReadOnly Property All() As Generic.Dictionary(Of String, SampleMixAdditionalResultData)
            Get
                Return _mixes
            End Get
        End Property
        Sub New()
            _mixes = New Generic.Dictionary(Of String, SampleMixAdditionalResultData)
            _mixes.Add("Mix1", Mix1)
        End Sub

    End Class


    ''' <summary>
    ''' Дополнительные результаты по основным вычисляемым величинам
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SampleAdditionalResultData
        'Коэф-т Y - вспом. величина, участв. в расчетах - Y-CMV
        Public ResY_CMV As Double
        'Коэф-т G - валовое содержание - Glob
        Public ResG_Glob As Double
        'Кол-во суммарные копий в объеме пробы - O-VKO
        Public ResO_VKO As Double
        Public Mixes As New SampleMixesAdditionalResultData
    End Class

    Public Class ChannelForMixAdditionalResultData
        Public B As Double
        'Эффективность
        Public Efficiency As Double
        Public K As Double
        Public Corrcoef As Double 'Коэф-т корреляции
    End Class

    Public Class ChannelsForMixAdditionalResultData
        Public Green As New ChannelForMixAdditionalResultData
        Public Yellow As New ChannelForMixAdditionalResultData
        Public Orange As New ChannelForMixAdditionalResultData

        ''' <summary>
        ''' Shares its objects with the Green, Yellow and Orange fields in the same way as the
        ''' sample channel container.
        ''' </summary>
        Private _channels As Generic.Dictionary(Of String, ChannelForMixAdditionalResultData)
        Public ReadOnly Property All() As Generic.Dictionary(Of String, ChannelForMixAdditionalResultData)
            Get
                Return _channels
            End Get
        End Property
        Sub New()
            _channels = New Generic.Dictionary(Of String, ChannelForMixAdditionalResultData)
            _channels.Add("Green", Green)
            _channels.Add("Yellow", Yellow)
            _channels.Add("Orange", Orange)
        End Sub
    End Class


    Public Class MixAdditionalResultData
        Public Channels As New ChannelsForMixAdditionalResultData
    End Class


    Public Class MixesAdditionalResultData
        Public Mix1 As New MixAdditionalResultData

        ''' <summary>
        ''' The "Mix1" entry is the Mix1 field object.
        ''' </summary>
        Private _mixes As Generic.Dictionary(Of String, MixAdditionalResultData)
        Public ReadOnly Property All() As Generic.Dictionary(Of String, MixAdditionalResultData)
            Get
                Return _mixes
            End Get
        End Property
        Sub New()
            _mixes = New Generic.Dictionary(Of String, MixAdditionalResultData)
            _mixes.Add("Mix1", Mix1)
        End Sub
    End Class

    Public Class AdditionalResultData
        Public Mixes As New MixesAdditionalResultData
    End Class

    Public Class RunAdditionalResultData
        Public Mixes As New MixesAdditionalResultData
    End Class

    ''' <summary>
    ''' Структура описывает данные, необходимые для определения состояния калибровочной кривой
    ''' </summary>
    ''' <remarks>Многие величины представлены как нижние и верхние пределы, т.к. одни и те же технологические нормы для разных серий отличаются по способу трактовки ("больше числа" / "больше или равно числу")
    ''' </remarks>
    Private Structure ChannelCheckParam
        'Пределы Ct для точки калибровки
        Public ctMin As Double
        Public ctMax As Double

        ''' <summary>
        ''' A CtState bit mask for the Ct states that count as valid for the calibration point.
        ''' </summary>
        Public validCt As CtState


        Public Sub New(ByVal ctMin As Double, ByVal ctMax As Double, ByVal validCt As CtState)
            Me.ctMin = ctMin
            Me.ctMax = ctMax
            Me.validCt = validCt
        End Sub
    End Structure

    ''' <summary>
    ''' Used as bit flags: Both = Group1 | Group2, and members are tested with And.
    ''' </summary>
    Public Enum BiomaterialStatus As Integer
        None = 0
        Group1 = 1
        Group2 = 2
        Both = 3
    End Enum

    ''' <summary>
    ''' GetRegressionParams returns exactly one of these values, the first check that fails.
    ''' </summary>
    Public Enum CalibratorResultStatus As Integer
        Ok = 0
        EffHigh = 1
        EffLow = 2
        BadCorrelation = 3
        BadSlope = 4
    End Enum

    ''' <summary>
    ''' The single states are bits (NotDetermined 1, High 2, Mid 4, Low 8), and the other members
    ''' are masks over them. Determined 14 = High | Mid | Low, BelowMax 12 = Mid | Low, HighOrMid 6,
    ''' AboveMin 7 = NotDetermined | High | Mid, AboveMax 3 = NotDetermined | High, and Any 15.
    ''' </summary>
    Public Enum CtState As Integer
        Undefined = 0
        NotDetermined = 1
        High = 2
        Mid = 4
        Low = 8
        Determined = 14
        BelowMax = 12
        HighOrMid = 6
        AboveMin = 7
        AboveMax = 3
        Any = 15
    End Enum

    ''' <summary>
    ''' Urine is 0, so it is the value of any unset field of this type.
    ''' </summary>
    Public Enum E_Biomaterials As Integer
        Urine = 0
        NotDetermined = 1
        Plasma = 2
        Plasma_0_2 = 3
        Plasma_1 = 4
        Alveolarwash = 5
        Liquor = 6
        Saliva = 7
        WholeBlood = 8
        Tissue = 9
        Other = 10
        AmnioticFluid = 11
    End Enum
#End Region
End Class
