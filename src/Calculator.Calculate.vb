Partial Public Class Calculator
    Implements CalculationLib.ICalculator

    ''' <summary>
    ''' This converts one run into the plug-in's own data form and calculates it. The series
    ''' settings go into a SerieData. The source, processed and filtered measurements are
    ''' converted into three RunResultsData sets of the same shape, and ExecuteCalculate turns
    ''' them into the result context. Only Mix1 and the Green, Yellow and Orange channels are
    ''' carried through.
    ''' </summary>
    Function Calculate(ByVal context As CalculationLib.CalculationContext) As CalculationLib.ResultContext Implements CalculationLib.ICalculator.Calculate
        ' Every series setting is optional. A missing key leaves the SerieData member at its
        ' own default, and no value is range-checked or compared here.
        Dim serie As New SerieData
        '--------------------- ЗАПОЛНЯЮ ИНФОРМАЦИЮ ИЗ SerieValues
        If context.SerieValues.ContainsKey("CVKO") Then
            ' Each setting is read under the exact name of the SerieData member it fills. If
            ' the key or the member is renamed on one side only, the value is silently
            ' dropped, because a missing key is simply skipped.
            serie.CVKO = context.SerieValues("CVKO")
        End If
        ' Each read is guarded by ContainsKey, so an absent key is skipped and never reaches the
        ' indexer. On a standard dictionary the indexer alone throws for a key it does not hold,
        ' which would end the whole calculation before any measurement is converted.
        If context.SerieValues.ContainsKey("SampleReorderCommentEng") Then
            serie.SampleReorderCommentEng = context.SerieValues("SampleReorderCommentEng")
        End If
        ' The Russian and English texts are read independently, so one language can be present
        ' without the other.
        If context.SerieValues.ContainsKey("NoDataErrorMessageRus") Then
            ' A key that is present but holds Nothing still passes ContainsKey. The member is then
            ' assigned Nothing and loses whatever default SerieData gave it, so only a key that is
            ' truly absent keeps the default.
            serie.NoDataErrorMessageRus = context.SerieValues("NoDataErrorMessageRus")
        End If
        If context.SerieValues.ContainsKey("NoDataErrorMessageEng") Then
            serie.NoDataErrorMessageEng = context.SerieValues("NoDataErrorMessageEng")
        End If
        ' Nothing in this method reads a member of serie back after setting it. serie is passed
        ' only to ExecuteCalculate, so what each setting means and how it is used, this name
        ' included, is decided there.
        If context.SerieValues.ContainsKey("VkoNameRus") Then
            serie.VkoNameRus = context.SerieValues("VkoNameRus")
        End If
        If context.SerieValues.ContainsKey("VkoNameEng") Then
            serie.VkoNameEng = context.SerieValues("VkoNameEng")
        End If
        ' Each block writes a different SerieData member, so no later read in this list overwrites
        ' an earlier one.
        If context.SerieValues.ContainsKey("SampleReorderCommentRus") Then
            serie.SampleReorderCommentRus = context.SerieValues("SampleReorderCommentRus")
        End If
        If context.SerieValues.ContainsKey("SampleVKOCommentRus") Then
            serie.SampleVKOCommentRus = context.SerieValues("SampleVKOCommentRus")
        End If
        If context.SerieValues.ContainsKey("SampleVKOCommentEng") Then
            serie.SampleVKOCommentEng = context.SerieValues("SampleVKOCommentEng")
        End If
        ' No parsing call is made on the value. If the member's type differs from the type of the
        ' stored value, the conversion happens in this assignment, so a value of an unsuitable
        ' kind would fail at this line rather than inside the calculation.
        If context.SerieValues.ContainsKey("UseControlBplus") Then
            serie.UseControlBplus = context.SerieValues("UseControlBplus")
        End If
        ' FailureNeg and FailurePos are looked up separately, so one of them may be set while the
        ' other stays at its default.
        If context.SerieValues.ContainsKey("FailureNeg") Then
            serie.FailureNeg = context.SerieValues("FailureNeg")
        End If
        If context.SerieValues.ContainsKey("FailurePos") Then
            serie.FailurePos = context.SerieValues("FailurePos")
        End If
        ' Six CKsg settings are read in all, named CKsg1 or CKsg2 followed by Green, Yellow or
        ' Orange. These are the same colour names the measurement conversion below keeps. The six
        ' are spread through this list rather than grouped, and each needs its own block.
        If context.SerieValues.ContainsKey("CKsg1Orange") Then
            serie.CKsg1Orange = context.SerieValues("CKsg1Orange")
        End If
        ' Min and max pairs such as Pc2CMin and Pc2CMax are not checked against each other
        ' here; they reach the calculation as given.
        If context.SerieValues.ContainsKey("Pc2CMin") Then
            serie.Pc2CMin = context.SerieValues("Pc2CMin")
        End If
        ' Eight Pc limits are read, C and Lg bounds with Min and Max for both Pc1 and Pc2. Each
        ' comes from its own key, and they appear in no particular order.
        If context.SerieValues.ContainsKey("Pc1LgMax") Then
            serie.Pc1LgMax = context.SerieValues("Pc1LgMax")
        End If
        If context.SerieValues.ContainsKey("Pc2LgMax") Then
            serie.Pc2LgMax = context.SerieValues("Pc2LgMax")
        End If
        If context.SerieValues.ContainsKey("CKsg2Orange") Then
            serie.CKsg2Orange = context.SerieValues("CKsg2Orange")
        End If
        If context.SerieValues.ContainsKey("Pc2CMax") Then
            serie.Pc2CMax = context.SerieValues("Pc2CMax")
        End If
        If context.SerieValues.ContainsKey("Pc1CMin") Then
            serie.Pc1CMin = context.SerieValues("Pc1CMin")
        End If
        If context.SerieValues.ContainsKey("Pc1LgMin") Then
            serie.Pc1LgMin = context.SerieValues("Pc1LgMin")
        End If
        If context.SerieValues.ContainsKey("Pc1CMax") Then
            serie.Pc1CMax = context.SerieValues("Pc1CMax")
        End If
        If context.SerieValues.ContainsKey("CKsg1Yellow") Then
            serie.CKsg1Yellow = context.SerieValues("CKsg1Yellow")
        End If
        If context.SerieValues.ContainsKey("CKsg2Yellow") Then
            serie.CKsg2Yellow = context.SerieValues("CKsg2Yellow")
        End If
        If context.SerieValues.ContainsKey("Pc2LgMin") Then
            serie.Pc2LgMin = context.SerieValues("Pc2LgMin")
        End If
        If context.SerieValues.ContainsKey("CKsg1Green") Then
            serie.CKsg1Green = context.SerieValues("CKsg1Green")
        End If
        ' The coefficients are copied as received, with no default applied when a key is
        ' absent beyond what SerieData holds.
        If context.SerieValues.ContainsKey("CoeffB") Then
            serie.CoeffB = context.SerieValues("CoeffB")
        End If
        If context.SerieValues.ContainsKey("CKsg2Green") Then
            serie.CKsg2Green = context.SerieValues("CKsg2Green")
        End If
        If context.SerieValues.ContainsKey("ContaminationMessageEng") Then
            serie.ContaminationMessageEng = context.SerieValues("ContaminationMessageEng")
        End If
        If context.SerieValues.ContainsKey("ContaminationMessageRus") Then
            serie.ContaminationMessageRus = context.SerieValues("ContaminationMessageRus")
        End If
        If context.SerieValues.ContainsKey("BminusVKOCommentRus") Then
            serie.BminusVKOCommentRus = context.SerieValues("BminusVKOCommentRus")
        End If
        If context.SerieValues.ContainsKey("BminusVKOCommentEng") Then
            serie.BminusVKOCommentEng = context.SerieValues("BminusVKOCommentEng")
        End If
        ' Three CoeffA variants are read, CoeffA_0_1, CoeffA_0_2 and CoeffA_1, against a single
        ' CoeffB. This method only stores them; which variant is used in which case is decided
        ' outside it.
        If context.SerieValues.ContainsKey("CoeffA_0_1") Then
            serie.CoeffA_0_1 = context.SerieValues("CoeffA_0_1")
        End If
        ' The LinMin and LinMax bounds come in three pairs, 0_1, 0_2 and _1. The last pair is
        ' spelled LinMin_1_ME and LinMax_1_ME with an extra underscore, and a key is found only
        ' when its text matches that spelling exactly.
        If context.SerieValues.ContainsKey("LinMax0_2ME") Then
            serie.LinMax0_2ME = context.SerieValues("LinMax0_2ME")
        End If
        If context.SerieValues.ContainsKey("CoeffA_1") Then
            serie.CoeffA_1 = context.SerieValues("CoeffA_1")
        End If
        If context.SerieValues.ContainsKey("LinMin0_2ME") Then
            serie.LinMin0_2ME = context.SerieValues("LinMin0_2ME")
        End If
        If context.SerieValues.ContainsKey("LinMax0_1ME") Then
            serie.LinMax0_1ME = context.SerieValues("LinMax0_1ME")
        End If
        If context.SerieValues.ContainsKey("CoeffA_0_2") Then
            serie.CoeffA_0_2 = context.SerieValues("CoeffA_0_2")
        End If
        If context.SerieValues.ContainsKey("LinMin0_1ME") Then
            serie.LinMin0_1ME = context.SerieValues("LinMin0_1ME")
        End If
        ' CGlobMin is read on its own; no matching maximum key is read anywhere in this list.
        If context.SerieValues.ContainsKey("CGlobMin") Then
            serie.CGlobMin = context.SerieValues("CGlobMin")
        End If
        If context.SerieValues.ContainsKey("LinMin_1_ME") Then
            serie.LinMin_1_ME = context.SerieValues("LinMin_1_ME")
        End If
        If context.SerieValues.ContainsKey("LinMax_1_ME") Then
            serie.LinMax_1_ME = context.SerieValues("LinMax_1_ME")
        End If
        ' From here on, most settings are message texts in Rus and Eng pairs. They are stored as
        ' given, and any of them reaches the output only through what ExecuteCalculate puts into
        ' cr.
        If context.SerieValues.ContainsKey("R2FailureMessageEng") Then
            serie.R2FailureMessageEng = context.SerieValues("R2FailureMessageEng")
        End If
        If context.SerieValues.ContainsKey("EfLowFailureMessageRus") Then
            serie.EfLowFailureMessageRus = context.SerieValues("EfLowFailureMessageRus")
        End If
        If context.SerieValues.ContainsKey("EfHighFailureMessageRus") Then
            serie.EfHighFailureMessageRus = context.SerieValues("EfHighFailureMessageRus")
        End If
        If context.SerieValues.ContainsKey("R2FailureMessageRus") Then
            serie.R2FailureMessageRus = context.SerieValues("R2FailureMessageRus")
        End If
        If context.SerieValues.ContainsKey("EfHighFailureMessageEng") Then
            serie.EfHighFailureMessageEng = context.SerieValues("EfHighFailureMessageEng")
        End If
        ' CalibratorsFailureMessage, with an s, and CalibratorFailureMessage, read further down,
        ' are different keys that fill different members. A text sent under one spelling never
        ' reaches the member of the other.
        If context.SerieValues.ContainsKey("CalibratorsFailureMessageEng") Then
            serie.CalibratorsFailureMessageEng = context.SerieValues("CalibratorsFailureMessageEng")
        End If
        If context.SerieValues.ContainsKey("CalibratorsFailureMessageRus") Then
            serie.CalibratorsFailureMessageRus = context.SerieValues("CalibratorsFailureMessageRus")
        End If
        If context.SerieValues.ContainsKey("EfLowFailureMessageEng") Then
            serie.EfLowFailureMessageEng = context.SerieValues("EfLowFailureMessageEng")
        End If
        If context.SerieValues.ContainsKey("CalibratorOKMessageRus") Then
            serie.CalibratorOKMessageRus = context.SerieValues("CalibratorOKMessageRus")
        End If
        If context.SerieValues.ContainsKey("CalibratorOKMessageEng") Then
            serie.CalibratorOKMessageEng = context.SerieValues("CalibratorOKMessageEng")
        End If
        If context.SerieValues.ContainsKey("ControlOKMessageEng") Then
            serie.ControlOKMessageEng = context.SerieValues("ControlOKMessageEng")
        End If
        If context.SerieValues.ContainsKey("ControlOKMessageRus") Then
            serie.ControlOKMessageRus = context.SerieValues("ControlOKMessageRus")
        End If
        If context.SerieValues.ContainsKey("CalibratorFailureMessageEng") Then
            serie.CalibratorFailureMessageEng = context.SerieValues("CalibratorFailureMessageEng")
        End If
        If context.SerieValues.ContainsKey("CalibratorFailureMessageRus") Then
            serie.CalibratorFailureMessageRus = context.SerieValues("CalibratorFailureMessageRus")
        End If
        ' CorrCoefMin is a lower bound only; no CorrCoefMax key is read.
        If context.SerieValues.ContainsKey("CorrCoefMin") Then
            serie.CorrCoefMin = context.SerieValues("CorrCoefMin")
        End If
        ' The key texts differ between VKO here and Vko in the earlier VkoName keys, and each is
        ' looked up exactly as written.
        If context.SerieValues.ContainsKey("VKOReorderCommentRus") Then
            serie.VKOReorderCommentRus = context.SerieValues("VKOReorderCommentRus")
        End If
        If context.SerieValues.ContainsKey("VKOReorderCommentEng") Then
            serie.VKOReorderCommentEng = context.SerieValues("VKOReorderCommentEng")
        End If
        If context.SerieValues.ContainsKey("EffMin") Then
            serie.EffMin = context.SerieValues("EffMin")
        End If
        If context.SerieValues.ContainsKey("EffMax") Then
            serie.EffMax = context.SerieValues("EffMax")
        End If
        If context.SerieValues.ContainsKey("AbsentChannelDataMessageEng") Then
            serie.AbsentChannelDataMessageEng = context.SerieValues("AbsentChannelDataMessageEng")
        End If
        If context.SerieValues.ContainsKey("AbsentChannelDataMessageRus") Then
            serie.AbsentChannelDataMessageRus = context.SerieValues("AbsentChannelDataMessageRus")
        End If
        If context.SerieValues.ContainsKey("MinCtParam") Then
            ' MinCtParam is the last setting read. The measurement conversion below does not
            ' depend on any series setting, so the order of these reads does not matter.
            serie.MinCtParam = context.SerieValues("MinCtParam")
        End If

        '---------------------------- ЗАПОЛНЕНИЕ СЫХДНЫХ ДАННЫХ -------------------------
        Dim MeasureData_Source As New RunResultsData
        ' The three channel objects are created empty, and nothing in this method fills them
        ' further. They only ensure RunValues has an object for each colour.
        MeasureData_Source.RunValues.Green = New RunDataForChannel
        MeasureData_Source.RunValues.Yellow = New RunDataForChannel
        MeasureData_Source.RunValues.Orange = New RunDataForChannel
        Dim Thresholds_Source As Dictionary(Of String, Object)
        If context.SourceMeasuredValues.RunValues.ContainsKey("Threashold") Then
            If TypeOf context.SourceMeasuredValues.RunValues("Threashold") Is Dictionary(Of String, Object) Then
                Thresholds_Source = context.SourceMeasuredValues.RunValues("Threashold")
            End If
        End If
        ' A reagent is read only when its key exists and its list is non-empty. Otherwise this
        ' method leaves the Ksg1 array of the new RunResultsData untouched.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("Ksg1") Then
            ' AndAlso tests IsNot Nothing first and skips the Count test when the list is Nothing;
            ' with And, both sides would run and a Nothing list would throw. A key holding Nothing
            ' and a key holding an empty list are therefore treated alike, and no array is made
            ' for either.
            If context.SourceMeasuredValues.ReagentValues("Ksg1") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("Ksg1").Count > 0 Then
                ' ReDim sizes the array to exactly one slot per measure; for example, 2
                ' measures give bounds 0 to 1. ReDim without Preserve replaces any array held
                ' there before.
                ReDim MeasureData_Source.Reagents.Ksg1(context.SourceMeasuredValues.ReagentValues("Ksg1").Count - 1)
                ' Ind is the array index and follows the order in which the list enumerates
                ' its measures. It is declared inside this block, so each reagent starts again
                ' at 0.
                Dim Ind As Integer = 0
                ' Each pass converts one measure and ends by writing exactly one slot. After the
                ' loop, Ind equals the list count, and every slot from 0 to Count - 1 holds a
                ' MeasureData.
                For Each mes In context.SourceMeasuredValues.ReagentValues("Ksg1")
                    ' PointsDict is new for every measure, so no two MeasureData objects share a
                    ' points dictionary.
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    ' Only the point named Mix1 is taken; points under any other name are
                    ' ignored.
                    If mes.Points.ContainsKey("Mix1") Then
                        ' ChannelsDict is also new for each measure. It is passed to the PointData
                        ' constructor only after all three colour checks have run.
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        ' Only the Green, Yellow and Orange channels are copied, and other
                        ' channel names are dropped. Each colour is added at most once, so
                        ' ChannelsDict.Add never meets a duplicate key.
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            ' A new ChannelData is made for each colour. The Info, Ct and
                            ' FluorescenceValues set next therefore belong to the Green entry only
                            ' and are not shared with the Yellow or Orange entry.
                            Dim channel As New ChannelData
                            ' The channel Info comes from the run-wide ChannelsInfo, not from
                            ' the measure. When ChannelsInfo has no entry for Mix1 or the
                            ' colour, Info stays at the ChannelData default, but the channel
                            ' is still added with its Ct and fluorescence.
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                ' The Info lookup goes two levels deep, mix first and then colour.
                                ' The inner ContainsKey runs only after the outer one has
                                ' confirmed a Mix1 entry, so the ChannelsInfo lookup by Mix1 never
                                ' meets a missing key.
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            ' Ct and FluorescenceValues are copied only when the measure
                            ' carries them. A missing value leaves the ChannelData default
                            ' instead of raising an error.
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ' The text Green appears in the ContainsKey test, the ChannelsInfo
                            ' lookup, each Values read and this Add. All of these must stay
                            ' identical; otherwise the colour is dropped or stored under another
                            ' name.
                            ChannelsDict.Add("Green", channel)
                        End If
                        ' Yellow has its own ContainsKey test, independent of Green. A measure may
                        ' carry any subset of the three colours, and each colour that is present
                        ' is converted.
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            ' Ct and fluorescence are read by two separate single-line Ifs, so a
                            ' Yellow channel may get a Ct without fluorescence values, or
                            ' fluorescence values without a Ct.
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        ' Orange is checked after Green and Yellow. The three colour blocks do not
                        ' depend on each other, so their order affects only the order in which
                        ' entries are inserted into ChannelsDict.
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        ' The point is added only when Mix1 was present. A Mix1 point with
                        ' none of the three colours still gets added, with an empty channel
                        ' dictionary.
                        Dim point As New PointData(ChannelsDict)
                        ' MixName is set to the same text as the dictionary key, so code
                        ' reading either gets the same mix name.
                        point.MixName = "Mix1"
                        ' This Add cannot meet a duplicate. PointsDict is new for this measure,
                        ' and Mix1 is the only key ever added to it.
                        PointsDict.Add("Mix1", point)
                    End If
                    ' Every input measure gets a slot, even when it has no Mix1 point; such a
                    ' slot holds a MeasureData built on an empty points dictionary. This keeps
                    ' a measure's array position equal to its position in the input
                    ' enumeration, so the same index refers to the same item in both.
                    MeasureData_Source.Reagents.Ksg1(Ind) = New MeasureData(PointsDict)
                    ' Ind advances after the slot is written, so the first measure lands in slot
                    ' 0. With 3 measures the slots written are 0, 1 and 2, and Ind ends at 3,
                    ' which is the list count.
                    Ind += 1
                Next
            End If
        End If
        ' Ksg2 is converted by the same rules as Ksg1: the key must be present and the list
        ' non-empty, only Mix1 is taken, and one slot is made per measure.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("Ksg2") Then
            If context.SourceMeasuredValues.ReagentValues("Ksg2") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("Ksg2").Count > 0 Then
                ' The Ksg2 array is sized independently of Ksg1, so the two reagents may hold
                ' different numbers of measures.
                ReDim MeasureData_Source.Reagents.Ksg2(context.SourceMeasuredValues.ReagentValues("Ksg2").Count - 1)
                Dim Ind As Integer = 0
                ' The Ksg2 loop is a separate copy of the Ksg1 code, not a shared routine. The
                ' conversion is written out once for each reagent list and the sample list in each
                ' of the three sets, eighteen loops in all, so a change to the rules has to be
                ' made in every one of them.
                For Each mes In context.SourceMeasuredValues.ReagentValues("Ksg2")
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    ' A Ksg2 measure without Mix1 goes straight to its slot with an empty
                    ' PointsDict.
                    If mes.Points.ContainsKey("Mix1") Then
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim channel As New ChannelData
                            ' Ksg2 channels take Info from the same ChannelsInfo entries as Ksg1
                            ' channels, so for a given colour both reagents get the same Info
                            ' value.
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            ' Ct and fluorescence are read from the Ksg2 measure itself, not from
                            ' ChannelsInfo. Among the ChannelData values set here, these are the
                            ' ones that can differ between reagents for the same colour.
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ChannelsDict.Add("Green", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        ' The PointData is built on the finished ChannelsDict, which holds from
                        ' zero to three colour entries, depending on the measure.
                        Dim point As New PointData(ChannelsDict)
                        point.MixName = "Mix1"
                        PointsDict.Add("Mix1", point)
                    End If
                    ' Every slot gets a new MeasureData, whether its points dictionary is empty or
                    ' not, so no Ksg2 slot is left as Nothing after the loop.
                    MeasureData_Source.Reagents.Ksg2(Ind) = New MeasureData(PointsDict)
                    Ind += 1
                Next
            End If
        End If
        ' Kminus is converted by the same rules as Ksg1, into its own array with its own index
        ' counter.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("Kminus") Then
            If context.SourceMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("Kminus").Count > 0 Then
                ' With 5 Kminus measures the bound is 4 and the slots are 0 to 4. The Count > 0
                ' guard above keeps the bound here from falling below 0.
                ReDim MeasureData_Source.Reagents.Kminus(context.SourceMeasuredValues.ReagentValues("Kminus").Count - 1)
                Dim Ind As Integer = 0
                ' Kminus measures are taken in the order the list enumerates them, so slot 0 holds
                ' the first one.
                For Each mes In context.SourceMeasuredValues.ReagentValues("Kminus")
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    If mes.Points.ContainsKey("Mix1") Then
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        ' The Kminus colour checks use the same colour names and the same
                        ' ChannelsInfo entries as the other reagents.
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ChannelsDict.Add("Green", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        Dim point As New PointData(ChannelsDict)
                        point.MixName = "Mix1"
                        PointsDict.Add("Mix1", point)
                    End If
                    ' Writing by index rather than appending relies on the array having been sized
                    ' from the same list that is being enumerated. Because the counts are equal,
                    ' each Ind from 0 to Count - 1 is in range.
                    MeasureData_Source.Reagents.Kminus(Ind) = New MeasureData(PointsDict)
                    Ind += 1
                Next
            End If
        End If
        ' Bminus is converted by the same rules as Ksg1. An absent or empty Bminus list leaves
        ' this array as the new RunResultsData holds it.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("Bminus") Then
            If context.SourceMeasuredValues.ReagentValues("Bminus") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("Bminus").Count > 0 Then
                ' ReDim fills the new Bminus array with Nothing slots. The loop below assigns
                ' every one of them, one per measure.
                ReDim MeasureData_Source.Reagents.Bminus(context.SourceMeasuredValues.ReagentValues("Bminus").Count - 1)
                Dim Ind As Integer = 0
                For Each mes In context.SourceMeasuredValues.ReagentValues("Bminus")
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    If mes.Points.ContainsKey("Mix1") Then
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    ' Bminus channels get the same Info as every other reagent for
                                    ' the same colour, because the Info lookup never depends on
                                    ' the reagent.
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ChannelsDict.Add("Green", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        Dim point As New PointData(ChannelsDict)
                        point.MixName = "Mix1"
                        PointsDict.Add("Mix1", point)
                    End If
                    MeasureData_Source.Reagents.Bminus(Ind) = New MeasureData(PointsDict)
                    Ind += 1
                Next
            End If
        End If
        ' PC1 is converted by the same rules as Ksg1. It is the last reagent copied; no other
        ' reagent keys are read from ReagentValues.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("PC1") Then
            If context.SourceMeasuredValues.ReagentValues("PC1") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("PC1").Count > 0 Then
                ' With a single PC1 measure the bound is 0, which gives one slot. Because of the
                ' Count > 0 guard, the bound here is never negative.
                ReDim MeasureData_Source.Reagents.PC1(context.SourceMeasuredValues.ReagentValues("PC1").Count - 1)
                Dim Ind As Integer = 0
                For Each mes In context.SourceMeasuredValues.ReagentValues("PC1")
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    ' PC1 measures are filtered on Mix1 exactly as the other reagents are; a PC1
                    ' point under any other mix name is not carried.
                    If mes.Points.ContainsKey("Mix1") Then
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ChannelsDict.Add("Green", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        Dim point As New PointData(ChannelsDict)
                        point.MixName = "Mix1"
                        PointsDict.Add("Mix1", point)
                    End If
                    ' After this loop, the source set's five reagent arrays are done. Each was
                    ' sized and filled independently, so their lengths may all differ.
                    MeasureData_Source.Reagents.PC1(Ind) = New MeasureData(PointsDict)
                    Ind += 1
                Next
            End If
        End If
        ' Samples is used here without a Nothing check, unlike the reagent lists, so every
        ' measured-values set must carry a Samples collection. An empty collection is
        ' accepted: Count - 1 gives an upper bound of -1, which makes a zero-length array, and
        ' the loop below does not run. With 3 samples the bound is 2 and the slots are 0, 1
        ' and 2.
        ReDim MeasureData_Source.Samples(context.SourceMeasuredValues.Samples.Count - 1)
        ' The sample counter is declared once and shared by all three sample loops. Each later
        ' loop must reset it before use.
        Dim Ind_Sample As Integer = 0
        ' Samples are converted in enumeration order, and each one takes the next array slot.
        For Each mes In context.SourceMeasuredValues.Samples
            ' SamplePointsDict is new for each sample, so each SampleMeasureData gets its own
            ' points dictionary.
            Dim SamplePointsDict As New Dictionary(Of String, PointData)
            ' Samples use the same Mix1-only, three-colour conversion as reagents, with the
            ' same channel Info lookup.
            If mes.Points.ContainsKey("Mix1") Then
                ' SampleChannelsDict collects up to three colour entries for this sample's Mix1
                ' point.
                Dim SampleChannelsDict As New Dictionary(Of String, ChannelData)
                ' A colour missing from the sample's Mix1 point is simply absent from the
                ' channel dictionary rather than present with empty values.
                If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                    Dim channel As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                            ' Sample channels take Info from the same ChannelsInfo entries as the
                            ' reagents, so samples and reagents get the same Info for each colour.
                            channel.Info = context.ChannelsInfo("Mix1")("Green")
                        End If
                    End If
                    ' As for reagents, a missing Ct or fluorescence entry leaves the
                    ' ChannelData default.
                    If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                    If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                    ' Green is added at most once per sample, because the dictionary is new and
                    ' Green is checked only in this block.
                    SampleChannelsDict.Add("Green", channel)
                End If
                If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                    Dim channel As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                            channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                        End If
                    End If
                    If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                    If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                    ' Yellow is added only when the sample's Mix1 channels contain it, so samples
                    ' and reagents may differ in which colours they carry.
                    SampleChannelsDict.Add("Yellow", channel)
                End If
                If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                    Dim channel As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                            channel.Info = context.ChannelsInfo("Mix1")("Orange")
                        End If
                    End If
                    If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                    If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                    SampleChannelsDict.Add("Orange", channel)
                End If
                Dim point As New PointData(SampleChannelsDict)
                point.MixName = "Mix1"
                ' Adding Mix1 to the new dictionary cannot fail on a duplicate, because it is the
                ' only key this dictionary receives.
                SamplePointsDict.Add("Mix1", point)
            End If
            ' A sample without a Mix1 point still gets an entry, with no points, so sample
            ' positions stay aligned with the input order.
            MeasureData_Source.Samples(Ind_Sample) = New SampleMeasureData(SamplePointsDict)
            ' Age and Sex are copied unchanged, with no range or value check.
            MeasureData_Source.Samples(Ind_Sample).Age = mes.Age
            MeasureData_Source.Samples(Ind_Sample).Sex = mes.Sex
            ' Biomaterial is matched by exact string against this fixed list of names. Any
            ' other text matches none of the branches, and so does Nothing, which VB compares
            ' as an empty string. In that case Biomaterial stays at whatever SampleMeasureData
            ' starts with, and no error is raised. Supporting a new material needs an
            ' E_Biomaterials member and a branch here, in all three sample loops.
            If mes.Biomaterial = "Urine" Then
                ' The branches are tried in order and the first match wins. Since all twelve names
                ' differ, at most one branch can match a given value.
                MeasureData_Source.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Urine
            ElseIf mes.Biomaterial = "NotDetermined" Then
                ' NotDetermined is a name of its own. An absent or unrecognised value does not map
                ' to it.
                MeasureData_Source.Samples(Ind_Sample).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf mes.Biomaterial = "Plasma" Then
                MeasureData_Source.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Plasma
            ElseIf mes.Biomaterial = "Plasma_0_2" Then
                ' The comparison is on the whole string. The text Plasma selects only Plasma, and
                ' Plasma_0_2 and Plasma_1 each need their exact suffixed text.
                MeasureData_Source.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Plasma_0_2
            ElseIf mes.Biomaterial = "Plasma_1" Then
                MeasureData_Source.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Plasma_1
            ElseIf mes.Biomaterial = "Alveolarwash" Then
                MeasureData_Source.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Alveolarwash
            ElseIf mes.Biomaterial = "Liquor" Then
                MeasureData_Source.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Liquor
            ElseIf mes.Biomaterial = "Saliva" Then
                MeasureData_Source.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Saliva
            ElseIf mes.Biomaterial = "WholeBlood" Then
                MeasureData_Source.Samples(Ind_Sample).Biomaterial = E_Biomaterials.WholeBlood
            ElseIf mes.Biomaterial = "Tissue" Then
                MeasureData_Source.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Tissue
            ElseIf mes.Biomaterial = "Other" Then
                ' Other is an ordinary entry in the list, not a catch-all; only the exact text
                ' Other selects it.
                MeasureData_Source.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Other
            ElseIf mes.Biomaterial = "AmnioticFluid" Then
                MeasureData_Source.Samples(Ind_Sample).Biomaterial = E_Biomaterials.AmnioticFluid
            End If
            ' The counter advances once per sample, whether or not the sample had a Mix1 point
            ' or a recognised biomaterial, so slots are never skipped.
            Ind_Sample += 1
        Next
        ''--------------------ЗАПОЛНЯЮ ПЕРВИЧНО ОБРАБОТАННЫЕ ИЗМЕРЕНИЯ-------------------
        Dim MeasureData_PrimaryProcessed As New RunResultsData
        ' The processed set gets the same three empty channel objects as the source set.
        MeasureData_PrimaryProcessed.RunValues.Green = New RunDataForChannel
        MeasureData_PrimaryProcessed.RunValues.Yellow = New RunDataForChannel
        MeasureData_PrimaryProcessed.RunValues.Orange = New RunDataForChannel
        Dim Thresholds_PrimaryProcessed As Dictionary(Of String, Object)
        If context.ProcessedMeasuredValues.RunValues.ContainsKey("Threashold") Then
            If TypeOf context.ProcessedMeasuredValues.RunValues("Threashold") Is Dictionary(Of String, Object) Then
                Thresholds_PrimaryProcessed = context.ProcessedMeasuredValues.RunValues("Threashold")
            End If
        End If
        ' The processed set is built from ProcessedMeasuredValues by exactly the same rules as
        ' the source set. Channel Info still comes from the same context.ChannelsInfo, so all
        ' three sets carry the same channel information.
        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Ksg1") Then
            ' This guard reads ProcessedMeasuredValues. The processed Ksg1 array is therefore
            ' built or left alone regardless of whether the source set had Ksg1.
            If context.ProcessedMeasuredValues.ReagentValues("Ksg1") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("Ksg1").Count > 0 Then
                ' With 3 processed Ksg1 measures the bound is 2, whatever the source count was, so
                ' the source and processed Ksg1 arrays can differ in length.
                ReDim MeasureData_PrimaryProcessed.Reagents.Ksg1(context.ProcessedMeasuredValues.ReagentValues("Ksg1").Count - 1)
                Dim Ind As Integer = 0
                ' This loop reads the processed measures only. Its slot count comes from the
                ' processed list, not from the source list.
                For Each mes In context.ProcessedMeasuredValues.ReagentValues("Ksg1")
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    ' A processed measure without Mix1 gets an empty slot here even if the source
                    ' measure at the same position had one. The two sets are converted separately
                    ' and are never compared.
                    If mes.Points.ContainsKey("Mix1") Then
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ChannelsDict.Add("Green", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        Dim point As New PointData(ChannelsDict)
                        point.MixName = "Mix1"
                        PointsDict.Add("Mix1", point)
                    End If
                    ' The same slot-per-measure rule keeps processed reagent positions in
                    ' input enumeration order.
                    MeasureData_PrimaryProcessed.Reagents.Ksg1(Ind) = New MeasureData(PointsDict)
                    Ind += 1
                Next
            End If
        End If
        ' Processed Ksg2 follows the same rules as source Ksg2 but is read from
        ' ProcessedMeasuredValues, with its own index starting at 0.
        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Ksg2") Then
            If context.ProcessedMeasuredValues.ReagentValues("Ksg2") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("Ksg2").Count > 0 Then
                ' The processed Ksg2 array is sized from the processed Ksg2 list only.
                ReDim MeasureData_PrimaryProcessed.Reagents.Ksg2(context.ProcessedMeasuredValues.ReagentValues("Ksg2").Count - 1)
                Dim Ind As Integer = 0
                For Each mes In context.ProcessedMeasuredValues.ReagentValues("Ksg2")
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    If mes.Points.ContainsKey("Mix1") Then
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ChannelsDict.Add("Green", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        Dim point As New PointData(ChannelsDict)
                        point.MixName = "Mix1"
                        PointsDict.Add("Mix1", point)
                    End If
                    MeasureData_PrimaryProcessed.Reagents.Ksg2(Ind) = New MeasureData(PointsDict)
                    Ind += 1
                Next
            End If
        End If
        ' Processed Kminus is converted by the same rules. If the processed set has no Kminus key,
        ' the processed Kminus array is left as the new RunResultsData holds it, whatever the
        ' source set had.
        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Kminus") Then
            If context.ProcessedMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("Kminus").Count > 0 Then
                ReDim MeasureData_PrimaryProcessed.Reagents.Kminus(context.ProcessedMeasuredValues.ReagentValues("Kminus").Count - 1)
                Dim Ind As Integer = 0
                For Each mes In context.ProcessedMeasuredValues.ReagentValues("Kminus")
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    If mes.Points.ContainsKey("Mix1") Then
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ChannelsDict.Add("Green", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        Dim point As New PointData(ChannelsDict)
                        point.MixName = "Mix1"
                        PointsDict.Add("Mix1", point)
                    End If
                    MeasureData_PrimaryProcessed.Reagents.Kminus(Ind) = New MeasureData(PointsDict)
                    Ind += 1
                Next
            End If
        End If
        ' Processed Bminus, like the other processed reagents, is read only from
        ' ProcessedMeasuredValues.
        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Bminus") Then
            If context.ProcessedMeasuredValues.ReagentValues("Bminus") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("Bminus").Count > 0 Then
                ReDim MeasureData_PrimaryProcessed.Reagents.Bminus(context.ProcessedMeasuredValues.ReagentValues("Bminus").Count - 1)
                Dim Ind As Integer = 0
                For Each mes In context.ProcessedMeasuredValues.ReagentValues("Bminus")
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    If mes.Points.ContainsKey("Mix1") Then
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ChannelsDict.Add("Green", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        Dim point As New PointData(ChannelsDict)
                        point.MixName = "Mix1"
                        PointsDict.Add("Mix1", point)
                    End If
                    MeasureData_PrimaryProcessed.Reagents.Bminus(Ind) = New MeasureData(PointsDict)
                    Ind += 1
                Next
            End If
        End If
        ' Processed PC1 completes the five processed reagent arrays. Each of them may differ in
        ' length from its source counterpart.
        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("PC1") Then
            If context.ProcessedMeasuredValues.ReagentValues("PC1") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("PC1").Count > 0 Then
                ReDim MeasureData_PrimaryProcessed.Reagents.PC1(context.ProcessedMeasuredValues.ReagentValues("PC1").Count - 1)
                Dim Ind As Integer = 0
                For Each mes In context.ProcessedMeasuredValues.ReagentValues("PC1")
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    If mes.Points.ContainsKey("Mix1") Then
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ChannelsDict.Add("Green", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        Dim point As New PointData(ChannelsDict)
                        point.MixName = "Mix1"
                        PointsDict.Add("Mix1", point)
                    End If
                    MeasureData_PrimaryProcessed.Reagents.PC1(Ind) = New MeasureData(PointsDict)
                    Ind += 1
                Next
            End If
        End If
        ' Processed samples are sized by their own count, not the source count. If the caller
        ' passes sets of different sizes, the three sample arrays differ in length, and
        ' nothing here checks that they match.
        ReDim MeasureData_PrimaryProcessed.Samples(context.ProcessedMeasuredValues.Samples.Count - 1)
        ' Ind_Sample still holds the source sample count when the source loop ends, so it must
        ' be set back to 0 here. Otherwise the first processed sample would be written past
        ' the end of the array just sized for it. For example, after 4 source samples the
        ' counter is 4, and index 4 does not exist in an array with bounds 0 to 3.
        Ind_Sample = 0
        ' Processed samples are converted like source samples, including Age, Sex and
        ' Biomaterial.
        For Each mes In context.ProcessedMeasuredValues.Samples
            ' Each processed sample gets its own points dictionary, as in the source loop.
            Dim SamplePointsDict As New Dictionary(Of String, PointData)
            If mes.Points.ContainsKey("Mix1") Then
                Dim SampleChannelsDict As New Dictionary(Of String, ChannelData)
                If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                    Dim channel As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                            channel.Info = context.ChannelsInfo("Mix1")("Green")
                        End If
                    End If
                    If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                    If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                    SampleChannelsDict.Add("Green", channel)
                End If
                If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                    Dim channel As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                            channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                        End If
                    End If
                    If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                    If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                    SampleChannelsDict.Add("Yellow", channel)
                End If
                If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                    Dim channel As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                            channel.Info = context.ChannelsInfo("Mix1")("Orange")
                        End If
                    End If
                    If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                    If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                    SampleChannelsDict.Add("Orange", channel)
                End If
                Dim point As New PointData(SampleChannelsDict)
                point.MixName = "Mix1"
                SamplePointsDict.Add("Mix1", point)
            End If
            ' The slot index here counts processed samples, which is why it was reset before
            ' this loop.
            MeasureData_PrimaryProcessed.Samples(Ind_Sample) = New SampleMeasureData(SamplePointsDict)
            ' Age and Sex are taken from the processed sample itself. If they differ between sets,
            ' each data set keeps its own value.
            MeasureData_PrimaryProcessed.Samples(Ind_Sample).Age = mes.Age
            MeasureData_PrimaryProcessed.Samples(Ind_Sample).Sex = mes.Sex
            ' This is the same name-to-enum mapping as for the source samples. The three
            ' copies have to stay identical, or one sample would be read as different
            ' materials in different data sets.
            If mes.Biomaterial = "Urine" Then
                MeasureData_PrimaryProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Urine
            ElseIf mes.Biomaterial = "NotDetermined" Then
                MeasureData_PrimaryProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf mes.Biomaterial = "Plasma" Then
                MeasureData_PrimaryProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Plasma
            ElseIf mes.Biomaterial = "Plasma_0_2" Then
                MeasureData_PrimaryProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Plasma_0_2
            ElseIf mes.Biomaterial = "Plasma_1" Then
                MeasureData_PrimaryProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Plasma_1
            ElseIf mes.Biomaterial = "Alveolarwash" Then
                MeasureData_PrimaryProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Alveolarwash
            ElseIf mes.Biomaterial = "Liquor" Then
                MeasureData_PrimaryProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Liquor
            ElseIf mes.Biomaterial = "Saliva" Then
                MeasureData_PrimaryProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Saliva
            ElseIf mes.Biomaterial = "WholeBlood" Then
                MeasureData_PrimaryProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.WholeBlood
            ElseIf mes.Biomaterial = "Tissue" Then
                MeasureData_PrimaryProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Tissue
            ElseIf mes.Biomaterial = "Other" Then
                MeasureData_PrimaryProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Other
            ElseIf mes.Biomaterial = "AmnioticFluid" Then
                MeasureData_PrimaryProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.AmnioticFluid
            End If
            Ind_Sample += 1
        Next
        '---------------------ЗАПОЛНЯЮ ВТОРИЧНО ОБРАБОТАННЫЕ ДАННЫЕ ---------------------
        Dim MeasureData_SecondProcessed As New RunResultsData
        ' The filtered set, held in MeasureData_SecondProcessed, gets the same three empty
        ' channel objects.
        MeasureData_SecondProcessed.RunValues.Green = New RunDataForChannel
        MeasureData_SecondProcessed.RunValues.Yellow = New RunDataForChannel
        MeasureData_SecondProcessed.RunValues.Orange = New RunDataForChannel
        Dim Thresholds_SecondProcessed As Dictionary(Of String, Object)
        If context.FilteredMeasuredValues.RunValues.ContainsKey("Threashold") Then
            If TypeOf context.FilteredMeasuredValues.RunValues("Threashold") Is Dictionary(Of String, Object) Then
                Thresholds_SecondProcessed = context.FilteredMeasuredValues.RunValues("Threashold")
            End If
        End If
        ' The filtered set is built from FilteredMeasuredValues by the same rules as the
        ' source and processed sets.
        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("Ksg1") Then
            ' The filtered Ksg1 guard reads FilteredMeasuredValues only, so the filtered array is
            ' built or skipped without regard to the other two sets.
            If context.FilteredMeasuredValues.ReagentValues("Ksg1") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("Ksg1").Count > 0 Then
                ' With 4 filtered Ksg1 measures the bound is 3, which gives slots 0 to 3.
                ReDim MeasureData_SecondProcessed.Reagents.Ksg1(context.FilteredMeasuredValues.ReagentValues("Ksg1").Count - 1)
                Dim Ind As Integer = 0
                For Each mes In context.FilteredMeasuredValues.ReagentValues("Ksg1")
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    If mes.Points.ContainsKey("Mix1") Then
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            ' Filtered Ct and fluorescence come from the filtered measure, with
                            ' the same ContainsKey guards as in the source and processed loops.
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ChannelsDict.Add("Green", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        Dim point As New PointData(ChannelsDict)
                        point.MixName = "Mix1"
                        PointsDict.Add("Mix1", point)
                    End If
                    ' Filtered reagent slots follow the filtered list's own order and count.
                    MeasureData_SecondProcessed.Reagents.Ksg1(Ind) = New MeasureData(PointsDict)
                    Ind += 1
                Next
            End If
        End If
        ' Filtered Ksg2 is converted from FilteredMeasuredValues by the same rules as the other
        ' Ksg2 blocks.
        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("Ksg2") Then
            If context.FilteredMeasuredValues.ReagentValues("Ksg2") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("Ksg2").Count > 0 Then
                ReDim MeasureData_SecondProcessed.Reagents.Ksg2(context.FilteredMeasuredValues.ReagentValues("Ksg2").Count - 1)
                Dim Ind As Integer = 0
                For Each mes In context.FilteredMeasuredValues.ReagentValues("Ksg2")
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    If mes.Points.ContainsKey("Mix1") Then
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ChannelsDict.Add("Green", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        Dim point As New PointData(ChannelsDict)
                        point.MixName = "Mix1"
                        PointsDict.Add("Mix1", point)
                    End If
                    MeasureData_SecondProcessed.Reagents.Ksg2(Ind) = New MeasureData(PointsDict)
                    Ind += 1
                Next
            End If
        End If
        ' Filtered Kminus follows the same rules, and its array length is the filtered Kminus
        ' count.
        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("Kminus") Then
            If context.FilteredMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("Kminus").Count > 0 Then
                ReDim MeasureData_SecondProcessed.Reagents.Kminus(context.FilteredMeasuredValues.ReagentValues("Kminus").Count - 1)
                Dim Ind As Integer = 0
                For Each mes In context.FilteredMeasuredValues.ReagentValues("Kminus")
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    If mes.Points.ContainsKey("Mix1") Then
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ChannelsDict.Add("Green", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        Dim point As New PointData(ChannelsDict)
                        point.MixName = "Mix1"
                        PointsDict.Add("Mix1", point)
                    End If
                    MeasureData_SecondProcessed.Reagents.Kminus(Ind) = New MeasureData(PointsDict)
                    Ind += 1
                Next
            End If
        End If
        ' Filtered Bminus follows the same rules, with its own index counter starting at 0.
        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("Bminus") Then
            If context.FilteredMeasuredValues.ReagentValues("Bminus") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("Bminus").Count > 0 Then
                ReDim MeasureData_SecondProcessed.Reagents.Bminus(context.FilteredMeasuredValues.ReagentValues("Bminus").Count - 1)
                Dim Ind As Integer = 0
                For Each mes In context.FilteredMeasuredValues.ReagentValues("Bminus")
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    If mes.Points.ContainsKey("Mix1") Then
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ChannelsDict.Add("Green", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        Dim point As New PointData(ChannelsDict)
                        point.MixName = "Mix1"
                        PointsDict.Add("Mix1", point)
                    End If
                    MeasureData_SecondProcessed.Reagents.Bminus(Ind) = New MeasureData(PointsDict)
                    Ind += 1
                Next
            End If
        End If
        ' Filtered PC1 is the last reagent of the last set. After it, all fifteen reagent arrays,
        ' five per set, have been either filled or left as their RunResultsData holds them.
        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("PC1") Then
            If context.FilteredMeasuredValues.ReagentValues("PC1") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("PC1").Count > 0 Then
                ReDim MeasureData_SecondProcessed.Reagents.PC1(context.FilteredMeasuredValues.ReagentValues("PC1").Count - 1)
                Dim Ind As Integer = 0
                For Each mes In context.FilteredMeasuredValues.ReagentValues("PC1")
                    Dim PointsDict As New Dictionary(Of String, PointData)
                    If mes.Points.ContainsKey("Mix1") Then
                        Dim ChannelsDict As New Dictionary(Of String, ChannelData)
                        If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                            If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            ChannelsDict.Add("Green", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                            If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            ChannelsDict.Add("Yellow", channel)
                        End If
                        If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim channel As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                            If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            ChannelsDict.Add("Orange", channel)
                        End If
                        Dim point As New PointData(ChannelsDict)
                        point.MixName = "Mix1"
                        PointsDict.Add("Mix1", point)
                    End If
                    MeasureData_SecondProcessed.Reagents.PC1(Ind) = New MeasureData(PointsDict)
                    Ind += 1
                Next
            End If
        End If
        ' The filtered sample array is sized from the filtered set alone. The same rules apply
        ' as for the source samples: a Samples collection must exist, and an empty one gives a
        ' zero-length array.
        ReDim MeasureData_SecondProcessed.Samples(context.FilteredMeasuredValues.Samples.Count - 1)
        ' This is the same reset as before the processed samples. The counter leaves the
        ' previous loop equal to that loop's sample count, so without it this loop would index
        ' outside the filtered sample array.
        Ind_Sample = 0
        ' Filtered samples are converted like the other two sets and indexed from 0 after the
        ' reset.
        For Each mes In context.FilteredMeasuredValues.Samples
            ' Each filtered sample gets its own points dictionary, as in the other two sample
            ' loops.
            Dim SamplePointsDict As New Dictionary(Of String, PointData)
            If mes.Points.ContainsKey("Mix1") Then
                Dim SampleChannelsDict As New Dictionary(Of String, ChannelData)
                If mes.Points("Mix1").Channels.ContainsKey("Green") Then
                    Dim channel As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                            channel.Info = context.ChannelsInfo("Mix1")("Green")
                        End If
                    End If
                    If mes.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Green").Values("Ct")
                    If mes.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                    SampleChannelsDict.Add("Green", channel)
                End If
                If mes.Points("Mix1").Channels.ContainsKey("Yellow") Then
                    Dim channel As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") Then
                            channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                        End If
                    End If
                    If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Yellow").Values("Ct")
                    If mes.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                    SampleChannelsDict.Add("Yellow", channel)
                End If
                If mes.Points("Mix1").Channels.ContainsKey("Orange") Then
                    Dim channel As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                            channel.Info = context.ChannelsInfo("Mix1")("Orange")
                        End If
                    End If
                    If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then channel.Ct = mes.Points("Mix1").Channels("Orange").Values("Ct")
                    If mes.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then channel.FluorescenceValues = mes.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                    SampleChannelsDict.Add("Orange", channel)
                End If
                Dim point As New PointData(SampleChannelsDict)
                point.MixName = "Mix1"
                SamplePointsDict.Add("Mix1", point)
            End If
            ' A filtered sample without Mix1 still takes its slot, keeping filtered sample
            ' positions aligned with the filtered input.
            MeasureData_SecondProcessed.Samples(Ind_Sample) = New SampleMeasureData(SamplePointsDict)
            ' Age and Sex are taken from the filtered sample, not from the source sample at the
            ' same position.
            MeasureData_SecondProcessed.Samples(Ind_Sample).Age = mes.Age
            MeasureData_SecondProcessed.Samples(Ind_Sample).Sex = mes.Sex
            ' This is the third copy of the biomaterial mapping, for the filtered samples.
            ' Keep its names in step with the source and processed copies.
            If mes.Biomaterial = "Urine" Then
                MeasureData_SecondProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Urine
            ElseIf mes.Biomaterial = "NotDetermined" Then
                MeasureData_SecondProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf mes.Biomaterial = "Plasma" Then
                MeasureData_SecondProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Plasma
            ElseIf mes.Biomaterial = "Plasma_0_2" Then
                MeasureData_SecondProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Plasma_0_2
            ElseIf mes.Biomaterial = "Plasma_1" Then
                MeasureData_SecondProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Plasma_1
            ElseIf mes.Biomaterial = "Alveolarwash" Then
                MeasureData_SecondProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Alveolarwash
            ElseIf mes.Biomaterial = "Liquor" Then
                MeasureData_SecondProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Liquor
            ElseIf mes.Biomaterial = "Saliva" Then
                MeasureData_SecondProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Saliva
            ElseIf mes.Biomaterial = "WholeBlood" Then
                MeasureData_SecondProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.WholeBlood
            ElseIf mes.Biomaterial = "Tissue" Then
                MeasureData_SecondProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Tissue
            ElseIf mes.Biomaterial = "Other" Then
                MeasureData_SecondProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.Other
            ElseIf mes.Biomaterial = "AmnioticFluid" Then
                MeasureData_SecondProcessed.Samples(Ind_Sample).Biomaterial = E_Biomaterials.AmnioticFluid
            End If
            ' After this loop, Ind_Sample equals the filtered sample count; the method does not
            ' read it again.
            Ind_Sample += 1
        Next

        '-------------------------ЗАПУСКАЮ РАСЧЕТ --------------------
        Dim cr As EndResultsData = ExecuteCalculate(serie, MeasureData_Source, MeasureData_PrimaryProcessed, MeasureData_SecondProcessed)

        ' The output context is built only from cr; nothing from the input context is copied
        ' into it directly. Everything below reads cr without Nothing checks, except for the
        ' reagent and sample arrays.
        Dim OutputResultContext As New CalculationLib.ResultContext
        '--------------- Генерация OutputResultContext и возврат результата ------------
        OutputResultContext.RunStatus = cr.RunStatus
        ' The two run comments are passed on unchanged as ErrorMessage1 and ErrorMessage2.
        OutputResultContext.ErrorMessage1 = cr.RunComment1
        ' Both comments are assigned even when they are Nothing, so ErrorMessage1 and
        ' ErrorMessage2 simply mirror what cr holds.
        OutputResultContext.ErrorMessage2 = cr.RunComment2
        'ГЕНЕРИРУЮ LIST(OF ENDRESULT) для реагентов: ****************************************
        Dim List_EndResult As List(Of CalculationLib.EndResult)
        ' EndResultObj is one variable that every reagent and sample loop below reuses. Each pass
        ' assigns it a new EndResult before use, so no result object is shared between entries.
        Dim EndResultObj As CalculationLib.EndResult
        ' A reagent key appears in ReagentResults only when cr holds an array for that
        ' reagent, not Nothing. The reagent key names used here match those read from the
        ' input.
        If cr.Reagents.Ksg1 IsNot Nothing Then
            ' A new list is made for each reagent. Reusing the previous reagent's list would put
            ' the results of both reagents into one object.
            List_EndResult = New List(Of CalculationLib.EndResult)
            ' The list is put into ReagentResults before it is filled. A List is a reference
            ' type, so results added to List_EndResult in the loop below appear in the
            ' returned context without a second assignment. A reagent that is Nothing in cr
            ' gets no key at all, while an empty array gets the key with an empty list.
            OutputResultContext.ReagentResults.Add("Ksg1", List_EndResult)
            If cr.Reagents.Ksg1 IsNot Nothing Then
                ' Results are appended in cr.Reagents.Ksg1 order, so position i in the Ksg1 list
                ' matches cr.Reagents.Ksg1(i). Nothing here checks that count against the input
                ' Ksg1 count.
                For Each Res In cr.Reagents.Ksg1
                    ' The new EndResult starts with whatever TestResults, AdditionalResults and
                    ' AdditionalMixResults its constructor gives. The ContainsKey forms below work
                    ' either way; the plain Add for Mix1 further down does not.
                    EndResultObj = New CalculationLib.EndResult
                    ' EndResultObj goes into the list first and is filled afterwards. The list
                    ' holds the same object, so the values set below appear in it.
                    List_EndResult.Add(EndResultObj)
                    ' ResMl and ResLg are written only when the calculation produced a value.
                    ' A missing key in TestResults therefore means no value, and readers must
                    ' not expect both keys on every result.
                    If Res.ResMl IsNot Nothing Then
                        ' The check-then-assign-or-Add form writes the value whether or not
                        ' the new EndResult already holds the key. A plain Add on a dictionary
                        ' fails when the key already exists.
                        If EndResultObj.TestResults.ContainsKey("ResMl") Then
                            EndResultObj.TestResults("ResMl") = Res.ResMl
                        Else
                            EndResultObj.TestResults.Add("ResMl", Res.ResMl)
                        End If
                    End If
                    If Res.ResLg IsNot Nothing Then
                        ' ResLg is tested separately from ResMl, so a result may carry either key,
                        ' both, or neither.
                        If EndResultObj.TestResults.ContainsKey("ResLg") Then
                            EndResultObj.TestResults("ResLg") = Res.ResLg
                        Else
                            EndResultObj.TestResults.Add("ResLg", Res.ResLg)
                        End If
                    End If
                    ' The three additional results are written on every result, even when the
                    ' calculation left them as Nothing. These keys are always present, unlike
                    ' ResMl and ResLg.
                    If EndResultObj.AdditionalResults.ContainsKey("ResY_CMV") Then
                        ' Res.AdditionalResults is read with no Nothing check, so every entry
                        ' ExecuteCalculate returns must have that object set. A single Nothing
                        ' entry stops the whole method with a NullReferenceException, and no
                        ' context is returned.
                        EndResultObj.AdditionalResults("ResY_CMV") = Res.AdditionalResults.ResY_CMV
                    Else
                        EndResultObj.AdditionalResults.Add("ResY_CMV", Res.AdditionalResults.ResY_CMV)
                    End If
                    If EndResultObj.AdditionalResults.ContainsKey("ResG_Glob") Then
                        ' ResG_Glob uses the same overwrite-or-add form as ResY_CMV, and its value
                        ' is passed on as cr holds it, Nothing included.
                        EndResultObj.AdditionalResults("ResG_Glob") = Res.AdditionalResults.ResG_Glob
                    Else
                        EndResultObj.AdditionalResults.Add("ResG_Glob", Res.AdditionalResults.ResG_Glob)
                    End If
                    If EndResultObj.AdditionalResults.ContainsKey("ResO_VKO") Then
                        EndResultObj.AdditionalResults("ResO_VKO") = Res.AdditionalResults.ResO_VKO
                    Else
                        EndResultObj.AdditionalResults.Add("ResO_VKO", Res.AdditionalResults.ResO_VKO)
                    End If
                    ' Mix1 and all three colour entries are created for every reagent result,
                    ' whatever channels the input measure had. Their Ct values are copied as
                    ' the calculation left them.
                    Dim AdditionalResultForMix_ As New CalculationLib.AdditionalResultForMix
                    ' A plain Add is used here, unlike the ContainsKey form above. It relies on a
                    ' new EndResult starting without a Mix1 entry in AdditionalMixResults.
                    EndResultObj.AdditionalMixResults.Add("Mix1", AdditionalResultForMix_)
                    Dim AdditionalResultForChannel As New CalculationLib.AdditionalResultForChannel
                    AdditionalResultForMix_.ChannelResults.Add("Green", AdditionalResultForChannel)
                    ' This reads through AdditionalResults.Mixes.Mix1.Channels.Green for each
                    ' result, so ExecuteCalculate has to fill that whole path for every entry
                    ' it returns, not only for measures that had Green data.
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        ' Any Nothing along Mixes.Mix1.Channels.Green raises an exception at this
                        ' read. The method then ends without returning a context.
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If
                    ' A new AdditionalResultForChannel must be created for each colour. If the
                    ' previous object were reused, two colour keys would point at one object
                    ' and the later Ct would overwrite the earlier one.
                    AdditionalResultForChannel = New CalculationLib.AdditionalResultForChannel
                    AdditionalResultForMix_.ChannelResults.Add("Yellow", AdditionalResultForChannel)
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                    End If
                    AdditionalResultForChannel = New CalculationLib.AdditionalResultForChannel
                    ' Orange is the third and last channel written for each result, so three
                    ' colour entries are added under Mix1 for every EndResult.
                    AdditionalResultForMix_.ChannelResults.Add("Orange", AdditionalResultForChannel)
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                    End If
                Next
            End If
        End If
        ' Ksg2 results are mapped exactly like Ksg1: the list goes into the context first,
        ' ResMl and ResLg are optional, and the additional results and Ct values are always
        ' written.
        If cr.Reagents.Ksg2 IsNot Nothing Then
            List_EndResult = New List(Of CalculationLib.EndResult)
            ' The Ksg2 key is added once per call, right after its list is made, just as for Ksg1.
            OutputResultContext.ReagentResults.Add("Ksg2", List_EndResult)
            If cr.Reagents.Ksg2 IsNot Nothing Then
                ' Ksg2 results are appended in cr.Reagents.Ksg2 order, so position i here matches
                ' cr.Reagents.Ksg2(i).
                For Each Res In cr.Reagents.Ksg2
                    EndResultObj = New CalculationLib.EndResult
                    List_EndResult.Add(EndResultObj)
                    If Res.ResMl IsNot Nothing Then
                        If EndResultObj.TestResults.ContainsKey("ResMl") Then
                            EndResultObj.TestResults("ResMl") = Res.ResMl
                        Else
                            EndResultObj.TestResults.Add("ResMl", Res.ResMl)
                        End If
                    End If
                    If Res.ResLg IsNot Nothing Then
                        If EndResultObj.TestResults.ContainsKey("ResLg") Then
                            EndResultObj.TestResults("ResLg") = Res.ResLg
                        Else
                            EndResultObj.TestResults.Add("ResLg", Res.ResLg)
                        End If
                    End If
                    ' All three additional results are written for Ksg2 results too, and they are
                    ' read from Res.AdditionalResults without a Nothing check.
                    If EndResultObj.AdditionalResults.ContainsKey("ResY_CMV") Then
                        EndResultObj.AdditionalResults("ResY_CMV") = Res.AdditionalResults.ResY_CMV
                    Else
                        EndResultObj.AdditionalResults.Add("ResY_CMV", Res.AdditionalResults.ResY_CMV)
                    End If
                    If EndResultObj.AdditionalResults.ContainsKey("ResG_Glob") Then
                        EndResultObj.AdditionalResults("ResG_Glob") = Res.AdditionalResults.ResG_Glob
                    Else
                        EndResultObj.AdditionalResults.Add("ResG_Glob", Res.AdditionalResults.ResG_Glob)
                    End If
                    If EndResultObj.AdditionalResults.ContainsKey("ResO_VKO") Then
                        EndResultObj.AdditionalResults("ResO_VKO") = Res.AdditionalResults.ResO_VKO
                    Else
                        EndResultObj.AdditionalResults.Add("ResO_VKO", Res.AdditionalResults.ResO_VKO)
                    End If
                    ' Each Ksg2 result gets its own mix object, so no two results share a Mix1
                    ' entry.
                    Dim AdditionalResultForMix_ As New CalculationLib.AdditionalResultForMix
                    EndResultObj.AdditionalMixResults.Add("Mix1", AdditionalResultForMix_)
                    Dim AdditionalResultForChannel As New CalculationLib.AdditionalResultForChannel
                    AdditionalResultForMix_.ChannelResults.Add("Green", AdditionalResultForChannel)
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If
                    AdditionalResultForChannel = New CalculationLib.AdditionalResultForChannel
                    AdditionalResultForMix_.ChannelResults.Add("Yellow", AdditionalResultForChannel)
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                    End If
                    AdditionalResultForChannel = New CalculationLib.AdditionalResultForChannel
                    AdditionalResultForMix_.ChannelResults.Add("Orange", AdditionalResultForChannel)
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                    End If
                Next
            End If
        End If
        ' Kminus results follow the same mapping as Ksg1, under the key Kminus.
        If cr.Reagents.Kminus IsNot Nothing Then
            List_EndResult = New List(Of CalculationLib.EndResult)
            ' Kminus results go under the key Kminus, the same text that is used when reading
            ' Kminus from the input.
            OutputResultContext.ReagentResults.Add("Kminus", List_EndResult)
            If cr.Reagents.Kminus IsNot Nothing Then
                ' Kminus results are appended in the order cr holds them.
                For Each Res In cr.Reagents.Kminus
                    EndResultObj = New CalculationLib.EndResult
                    List_EndResult.Add(EndResultObj)
                    If Res.ResMl IsNot Nothing Then
                        If EndResultObj.TestResults.ContainsKey("ResMl") Then
                            EndResultObj.TestResults("ResMl") = Res.ResMl
                        Else
                            EndResultObj.TestResults.Add("ResMl", Res.ResMl)
                        End If
                    End If
                    If Res.ResLg IsNot Nothing Then
                        If EndResultObj.TestResults.ContainsKey("ResLg") Then
                            EndResultObj.TestResults("ResLg") = Res.ResLg
                        Else
                            EndResultObj.TestResults.Add("ResLg", Res.ResLg)
                        End If
                    End If
                    If EndResultObj.AdditionalResults.ContainsKey("ResY_CMV") Then
                        EndResultObj.AdditionalResults("ResY_CMV") = Res.AdditionalResults.ResY_CMV
                    Else
                        EndResultObj.AdditionalResults.Add("ResY_CMV", Res.AdditionalResults.ResY_CMV)
                    End If
                    If EndResultObj.AdditionalResults.ContainsKey("ResG_Glob") Then
                        EndResultObj.AdditionalResults("ResG_Glob") = Res.AdditionalResults.ResG_Glob
                    Else
                        EndResultObj.AdditionalResults.Add("ResG_Glob", Res.AdditionalResults.ResG_Glob)
                    End If
                    If EndResultObj.AdditionalResults.ContainsKey("ResO_VKO") Then
                        EndResultObj.AdditionalResults("ResO_VKO") = Res.AdditionalResults.ResO_VKO
                    Else
                        EndResultObj.AdditionalResults.Add("ResO_VKO", Res.AdditionalResults.ResO_VKO)
                    End If
                    ' Each Kminus result gets a fresh mix object, as for the other reagents, so
                    ' its three Ct values stay apart from those of other results.
                    Dim AdditionalResultForMix_ As New CalculationLib.AdditionalResultForMix
                    EndResultObj.AdditionalMixResults.Add("Mix1", AdditionalResultForMix_)
                    Dim AdditionalResultForChannel As New CalculationLib.AdditionalResultForChannel
                    AdditionalResultForMix_.ChannelResults.Add("Green", AdditionalResultForChannel)
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If
                    AdditionalResultForChannel = New CalculationLib.AdditionalResultForChannel
                    AdditionalResultForMix_.ChannelResults.Add("Yellow", AdditionalResultForChannel)
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                    End If
                    AdditionalResultForChannel = New CalculationLib.AdditionalResultForChannel
                    AdditionalResultForMix_.ChannelResults.Add("Orange", AdditionalResultForChannel)
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                    End If
                Next
            End If
        End If
        ' Bminus results follow the same mapping as Ksg1, under the key Bminus.
        If cr.Reagents.Bminus IsNot Nothing Then
            List_EndResult = New List(Of CalculationLib.EndResult)
            OutputResultContext.ReagentResults.Add("Bminus", List_EndResult)
            If cr.Reagents.Bminus IsNot Nothing Then
                ' Bminus results keep cr's order, so position i here matches
                ' cr.Reagents.Bminus(i).
                For Each Res In cr.Reagents.Bminus
                    EndResultObj = New CalculationLib.EndResult
                    List_EndResult.Add(EndResultObj)
                    If Res.ResMl IsNot Nothing Then
                        If EndResultObj.TestResults.ContainsKey("ResMl") Then
                            EndResultObj.TestResults("ResMl") = Res.ResMl
                        Else
                            EndResultObj.TestResults.Add("ResMl", Res.ResMl)
                        End If
                    End If
                    If Res.ResLg IsNot Nothing Then
                        If EndResultObj.TestResults.ContainsKey("ResLg") Then
                            EndResultObj.TestResults("ResLg") = Res.ResLg
                        Else
                            EndResultObj.TestResults.Add("ResLg", Res.ResLg)
                        End If
                    End If
                    If EndResultObj.AdditionalResults.ContainsKey("ResY_CMV") Then
                        EndResultObj.AdditionalResults("ResY_CMV") = Res.AdditionalResults.ResY_CMV
                    Else
                        EndResultObj.AdditionalResults.Add("ResY_CMV", Res.AdditionalResults.ResY_CMV)
                    End If
                    If EndResultObj.AdditionalResults.ContainsKey("ResG_Glob") Then
                        EndResultObj.AdditionalResults("ResG_Glob") = Res.AdditionalResults.ResG_Glob
                    Else
                        EndResultObj.AdditionalResults.Add("ResG_Glob", Res.AdditionalResults.ResG_Glob)
                    End If
                    If EndResultObj.AdditionalResults.ContainsKey("ResO_VKO") Then
                        EndResultObj.AdditionalResults("ResO_VKO") = Res.AdditionalResults.ResO_VKO
                    Else
                        EndResultObj.AdditionalResults.Add("ResO_VKO", Res.AdditionalResults.ResO_VKO)
                    End If
                    Dim AdditionalResultForMix_ As New CalculationLib.AdditionalResultForMix
                    EndResultObj.AdditionalMixResults.Add("Mix1", AdditionalResultForMix_)
                    Dim AdditionalResultForChannel As New CalculationLib.AdditionalResultForChannel
                    AdditionalResultForMix_.ChannelResults.Add("Green", AdditionalResultForChannel)
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If
                    AdditionalResultForChannel = New CalculationLib.AdditionalResultForChannel
                    AdditionalResultForMix_.ChannelResults.Add("Yellow", AdditionalResultForChannel)
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                    End If
                    AdditionalResultForChannel = New CalculationLib.AdditionalResultForChannel
                    AdditionalResultForMix_.ChannelResults.Add("Orange", AdditionalResultForChannel)
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                    End If
                Next
            End If
        End If
        ' PC1 results follow the same mapping as Ksg1, under the key PC1.
        If cr.Reagents.PC1 IsNot Nothing Then
            List_EndResult = New List(Of CalculationLib.EndResult)
            ' PC1 is the last reagent key added to ReagentResults. At most five keys are added
            ' here, one for each reagent for which cr holds an array.
            OutputResultContext.ReagentResults.Add("PC1", List_EndResult)
            If cr.Reagents.PC1 IsNot Nothing Then
                ' PC1 results follow cr.Reagents.PC1 order.
                For Each Res In cr.Reagents.PC1
                    EndResultObj = New CalculationLib.EndResult
                    List_EndResult.Add(EndResultObj)
                    If Res.ResMl IsNot Nothing Then
                        If EndResultObj.TestResults.ContainsKey("ResMl") Then
                            EndResultObj.TestResults("ResMl") = Res.ResMl
                        Else
                            EndResultObj.TestResults.Add("ResMl", Res.ResMl)
                        End If
                    End If
                    If Res.ResLg IsNot Nothing Then
                        If EndResultObj.TestResults.ContainsKey("ResLg") Then
                            EndResultObj.TestResults("ResLg") = Res.ResLg
                        Else
                            EndResultObj.TestResults.Add("ResLg", Res.ResLg)
                        End If
                    End If
                    If EndResultObj.AdditionalResults.ContainsKey("ResY_CMV") Then
                        EndResultObj.AdditionalResults("ResY_CMV") = Res.AdditionalResults.ResY_CMV
                    Else
                        EndResultObj.AdditionalResults.Add("ResY_CMV", Res.AdditionalResults.ResY_CMV)
                    End If
                    If EndResultObj.AdditionalResults.ContainsKey("ResG_Glob") Then
                        EndResultObj.AdditionalResults("ResG_Glob") = Res.AdditionalResults.ResG_Glob
                    Else
                        EndResultObj.AdditionalResults.Add("ResG_Glob", Res.AdditionalResults.ResG_Glob)
                    End If
                    If EndResultObj.AdditionalResults.ContainsKey("ResO_VKO") Then
                        EndResultObj.AdditionalResults("ResO_VKO") = Res.AdditionalResults.ResO_VKO
                    Else
                        EndResultObj.AdditionalResults.Add("ResO_VKO", Res.AdditionalResults.ResO_VKO)
                    End If
                    Dim AdditionalResultForMix_ As New CalculationLib.AdditionalResultForMix
                    EndResultObj.AdditionalMixResults.Add("Mix1", AdditionalResultForMix_)
                    Dim AdditionalResultForChannel As New CalculationLib.AdditionalResultForChannel
                    AdditionalResultForMix_.ChannelResults.Add("Green", AdditionalResultForChannel)
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If
                    AdditionalResultForChannel = New CalculationLib.AdditionalResultForChannel
                    AdditionalResultForMix_.ChannelResults.Add("Yellow", AdditionalResultForChannel)
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                    End If
                    AdditionalResultForChannel = New CalculationLib.AdditionalResultForChannel
                    AdditionalResultForMix_.ChannelResults.Add("Orange", AdditionalResultForChannel)
                    If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                        AdditionalResultForChannel.Results("Ct") = Res.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                    Else
                        AdditionalResultForChannel.Results.Add("Ct", Res.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                    End If
                Next
            End If
        End If
        ' Sample results are appended in cr.Samples order, so position i in SamplesResults
        ' matches cr.Samples(i). When cr.Samples is Nothing, no sample results are added here.
        If cr.Samples IsNot Nothing Then
            ' When cr.Samples has length 0, the loop runs from 0 to -1 and adds nothing. With
            ' length 3, i takes the values 0, 1 and 2.
            For i = 0 To cr.Samples.Length - 1
                EndResultObj = New CalculationLib.EndResult
                ' The sample result is added to SamplesResults before it is filled, like the
                ' reagent results. Nothing here checks the sample count against any input sample
                ' count.
                OutputResultContext.SamplesResults.Add(EndResultObj)
                ' For samples, as for reagents, ResMl and ResLg are optional keys and appear
                ' only when the calculation set them.
                If cr.Samples(i).ResMl IsNot Nothing Then
                    If EndResultObj.TestResults.ContainsKey("ResMl") Then
                        EndResultObj.TestResults("ResMl") = cr.Samples(i).ResMl
                    Else
                        EndResultObj.TestResults.Add("ResMl", cr.Samples(i).ResMl)
                    End If
                End If
                If cr.Samples(i).ResLg IsNot Nothing Then
                    If EndResultObj.TestResults.ContainsKey("ResLg") Then
                        EndResultObj.TestResults("ResLg") = cr.Samples(i).ResLg
                    Else
                        EndResultObj.TestResults.Add("ResLg", cr.Samples(i).ResLg)
                    End If
                End If
                ' ResY_CMV, ResG_Glob and ResO_VKO are always written for a sample, even as
                ' Nothing, so each sample result carries all three keys.
                If EndResultObj.AdditionalResults.ContainsKey("ResY_CMV") Then
                    ' cr.Samples(i) and its AdditionalResults are both read without a Nothing
                    ' check. Every index of cr.Samples must therefore hold a result with
                    ' AdditionalResults set.
                    EndResultObj.AdditionalResults("ResY_CMV") = cr.Samples(i).AdditionalResults.ResY_CMV
                Else
                    EndResultObj.AdditionalResults.Add("ResY_CMV", cr.Samples(i).AdditionalResults.ResY_CMV)
                End If
                If EndResultObj.AdditionalResults.ContainsKey("ResG_Glob") Then
                    EndResultObj.AdditionalResults("ResG_Glob") = cr.Samples(i).AdditionalResults.ResG_Glob
                Else
                    EndResultObj.AdditionalResults.Add("ResG_Glob", cr.Samples(i).AdditionalResults.ResG_Glob)
                End If
                If EndResultObj.AdditionalResults.ContainsKey("ResO_VKO") Then
                    EndResultObj.AdditionalResults("ResO_VKO") = cr.Samples(i).AdditionalResults.ResO_VKO
                Else
                    EndResultObj.AdditionalResults.Add("ResO_VKO", cr.Samples(i).AdditionalResults.ResO_VKO)
                End If
                ' Each sample result gets its own mix and channel objects; the Ct for each
                ' colour comes from the same path in cr.Samples(i), which must be filled for
                ' every sample.
                Dim AdditionalResultForMix_ As New CalculationLib.AdditionalResultForMix
                ' This is a plain Add again, so a new EndResult must start with no Mix1 entry in
                ' AdditionalMixResults.
                EndResultObj.AdditionalMixResults.Add("Mix1", AdditionalResultForMix_)
                Dim AdditionalResultForChannel As New CalculationLib.AdditionalResultForChannel
                AdditionalResultForMix_.ChannelResults.Add("Green", AdditionalResultForChannel)
                If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                    ' An unset link in cr.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Green
                    ' raises an exception here. The method then ends with no context returned.
                    AdditionalResultForChannel.Results("Ct") = cr.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                Else
                    AdditionalResultForChannel.Results.Add("Ct", cr.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                End If
                ' This is a fresh channel object for Yellow, so that its Ct does not overwrite
                ' Green's.
                AdditionalResultForChannel = New CalculationLib.AdditionalResultForChannel
                AdditionalResultForMix_.ChannelResults.Add("Yellow", AdditionalResultForChannel)
                If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                    AdditionalResultForChannel.Results("Ct") = cr.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                Else
                    AdditionalResultForChannel.Results.Add("Ct", cr.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                End If
                ' This is a fresh channel object for Orange, for the same reason.
                AdditionalResultForChannel = New CalculationLib.AdditionalResultForChannel
                AdditionalResultForMix_.ChannelResults.Add("Orange", AdditionalResultForChannel)
                If AdditionalResultForChannel.Results.ContainsKey("Ct") Then
                    AdditionalResultForChannel.Results("Ct") = cr.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                Else
                    AdditionalResultForChannel.Results.Add("Ct", cr.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                End If

            Next
        End If

        ''---------------------------------- ЗАПОЛНЯЮ ДОПОЛНИТЕЛЬНЫЕ РЕЗУЛЬТАТЫ -------------------------
        Dim AdditionalResultForMixRes As New CalculationLib.AdditionalResultForMix
        ' The run-level calibration figures are given per channel for Mix1 only. All three
        ' colours are always written, read from cr.AdditionalResults.Mixes.Mix1.Channels,
        ' which ExecuteCalculate therefore has to populate even for a channel without data.
        OutputResultContext.AdditionalMixResults.Add("Mix1", AdditionalResultForMixRes)
        ' A single mix object serves the whole run; unlike the per-result mixes, it is made only
        ' once.
        Dim AdditionalResultForChannelRes As New CalculationLib.AdditionalResultForChannel
        AdditionalResultForMixRes.ChannelResults.Add("Green", AdditionalResultForChannelRes)
        ' The key strings B, Efficiency, K and Corrcoef are the names under which these values
        ' leave the plug-in. Any change must be made in all three colour blocks alike.
        If AdditionalResultForChannelRes.Results.ContainsKey("B") Then
            ' B, Efficiency, K and Corrcoef are each written even when cr holds Nothing for them,
            ' so all four keys are present for each colour.
            AdditionalResultForChannelRes.Results("B") = cr.AdditionalResults.Mixes.Mix1.Channels.Green.B
        Else
            AdditionalResultForChannelRes.Results.Add("B", cr.AdditionalResults.Mixes.Mix1.Channels.Green.B)
        End If
        If AdditionalResultForChannelRes.Results.ContainsKey("Efficiency") Then
            AdditionalResultForChannelRes.Results("Efficiency") = cr.AdditionalResults.Mixes.Mix1.Channels.Green.Efficiency
        Else
            AdditionalResultForChannelRes.Results.Add("Efficiency", cr.AdditionalResults.Mixes.Mix1.Channels.Green.Efficiency)
        End If
        If AdditionalResultForChannelRes.Results.ContainsKey("K") Then
            AdditionalResultForChannelRes.Results("K") = cr.AdditionalResults.Mixes.Mix1.Channels.Green.K
        Else
            AdditionalResultForChannelRes.Results.Add("K", cr.AdditionalResults.Mixes.Mix1.Channels.Green.K)
        End If
        If AdditionalResultForChannelRes.Results.ContainsKey("Corrcoef") Then
            AdditionalResultForChannelRes.Results("Corrcoef") = cr.AdditionalResults.Mixes.Mix1.Channels.Green.Corrcoef
        Else
            AdditionalResultForChannelRes.Results.Add("Corrcoef", cr.AdditionalResults.Mixes.Mix1.Channels.Green.Corrcoef)
        End If

        ' The channel object is replaced before Yellow is added, for the same reason as in the
        ' per-result blocks. Otherwise Green and Yellow would share one Results dictionary and
        ' Yellow's B, Efficiency, K and Corrcoef would replace Green's.
        AdditionalResultForChannelRes = New CalculationLib.AdditionalResultForChannel
        AdditionalResultForMixRes.ChannelResults.Add("Yellow", AdditionalResultForChannelRes)
        If AdditionalResultForChannelRes.Results.ContainsKey("B") Then
            AdditionalResultForChannelRes.Results("B") = cr.AdditionalResults.Mixes.Mix1.Channels.Yellow.B
        Else
            AdditionalResultForChannelRes.Results.Add("B", cr.AdditionalResults.Mixes.Mix1.Channels.Yellow.B)
        End If
        If AdditionalResultForChannelRes.Results.ContainsKey("Efficiency") Then
            AdditionalResultForChannelRes.Results("Efficiency") = cr.AdditionalResults.Mixes.Mix1.Channels.Yellow.Efficiency
        Else
            AdditionalResultForChannelRes.Results.Add("Efficiency", cr.AdditionalResults.Mixes.Mix1.Channels.Yellow.Efficiency)
        End If
        If AdditionalResultForChannelRes.Results.ContainsKey("K") Then
            AdditionalResultForChannelRes.Results("K") = cr.AdditionalResults.Mixes.Mix1.Channels.Yellow.K
        Else
            AdditionalResultForChannelRes.Results.Add("K", cr.AdditionalResults.Mixes.Mix1.Channels.Yellow.K)
        End If
        If AdditionalResultForChannelRes.Results.ContainsKey("Corrcoef") Then
            AdditionalResultForChannelRes.Results("Corrcoef") = cr.AdditionalResults.Mixes.Mix1.Channels.Yellow.Corrcoef
        Else
            AdditionalResultForChannelRes.Results.Add("Corrcoef", cr.AdditionalResults.Mixes.Mix1.Channels.Yellow.Corrcoef)
        End If

        ' The channel object is replaced again for Orange, so that each colour keeps its own
        ' calibration figures.
        AdditionalResultForChannelRes = New CalculationLib.AdditionalResultForChannel
        ' Orange follows the same four keys as Green and Yellow, read from the Orange channel
        ' of cr.
        AdditionalResultForMixRes.ChannelResults.Add("Orange", AdditionalResultForChannelRes)
        If AdditionalResultForChannelRes.Results.ContainsKey("B") Then
            AdditionalResultForChannelRes.Results("B") = cr.AdditionalResults.Mixes.Mix1.Channels.Orange.B
        Else
            AdditionalResultForChannelRes.Results.Add("B", cr.AdditionalResults.Mixes.Mix1.Channels.Orange.B)
        End If
        If AdditionalResultForChannelRes.Results.ContainsKey("Efficiency") Then
            AdditionalResultForChannelRes.Results("Efficiency") = cr.AdditionalResults.Mixes.Mix1.Channels.Orange.Efficiency
        Else
            AdditionalResultForChannelRes.Results.Add("Efficiency", cr.AdditionalResults.Mixes.Mix1.Channels.Orange.Efficiency)
        End If
        If AdditionalResultForChannelRes.Results.ContainsKey("K") Then
            AdditionalResultForChannelRes.Results("K") = cr.AdditionalResults.Mixes.Mix1.Channels.Orange.K
        Else
            AdditionalResultForChannelRes.Results.Add("K", cr.AdditionalResults.Mixes.Mix1.Channels.Orange.K)
        End If
        If AdditionalResultForChannelRes.Results.ContainsKey("Corrcoef") Then
            AdditionalResultForChannelRes.Results("Corrcoef") = cr.AdditionalResults.Mixes.Mix1.Channels.Orange.Corrcoef
        Else
            AdditionalResultForChannelRes.Results.Add("Corrcoef", cr.AdditionalResults.Mixes.Mix1.Channels.Orange.Corrcoef)
        End If
        ''-----------------------------------ЗАПОЛНЯЮ ГРАФИКИ ------------------------------
        OutputResultContext.Graphs.Add("ChartGreen", New CalculationLib.GraphContext)
        ' Each chart gets a CalibrationLine and a CalibrationPoints component from cr.Graphs.
        ' The chart is added under its name and then fetched by the same string, so the two
        ' strings must match exactly. cr.Graphs.ChartGreen has to exist even when the Green
        ' channel had no data.
        OutputResultContext.Graphs("ChartGreen").Components.Add("CalibrationLine", cr.Graphs.ChartGreen.CalibrationLine)
        ' The chart components are assigned from cr.Graphs as they are. Whatever objects
        ' ExecuteCalculate produced are what the caller receives under these names.
        OutputResultContext.Graphs("ChartGreen").Components.Add("CalibrationPoints", cr.Graphs.ChartGreen.CalibrationPoints)

        ' The Yellow chart is built from cr.Graphs.ChartYellow with the same two component
        ' names as the other charts.
        OutputResultContext.Graphs.Add("ChartYellow", New CalculationLib.GraphContext)
        ' The Yellow chart adds CalibrationPoints before CalibrationLine. Components are fetched
        ' by name, so this order does not change which value each name holds.
        OutputResultContext.Graphs("ChartYellow").Components.Add("CalibrationPoints", cr.Graphs.ChartYellow.CalibrationPoints)
        OutputResultContext.Graphs("ChartYellow").Components.Add("CalibrationLine", cr.Graphs.ChartYellow.CalibrationLine)

        ' The Orange chart is built from cr.Graphs.ChartOrange. All three charts are always
        ' added, so the returned Graphs always has these three keys.
        OutputResultContext.Graphs.Add("ChartOrange", New CalculationLib.GraphContext)
        OutputResultContext.Graphs("ChartOrange").Components.Add("CalibrationLine", cr.Graphs.ChartOrange.CalibrationLine)
        OutputResultContext.Graphs("ChartOrange").Components.Add("CalibrationPoints", cr.Graphs.ChartOrange.CalibrationPoints)
        '-------------------------------------ВОЗВРАЩАЮ РЕЗУЛЬТАТ-------------------------
        Return OutputResultContext
    End Function
End Class
