' Stand-in for the host program, which is not to be had. It reads a run file, builds the
' CalculationContext, creates the plug-in's Calculator as the host would, calls Calculate and
' prints the whole ResultContext as plain text. It does no processing of its own: the same
' measurements go in as source, processed and filtered values.
'
'     dotnet run --project stubs/Host -- stubs/Host/run.json
Public Module Program

    Public Function Main(ByVal args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: Host RUN-FILE.json")
            Return 2
        End If
        Dim calculator As ICalculator = New Global.Calculator.Calculator()
        Print(calculator.Calculate(ReadRun(File.ReadAllText(args(0)))), Console.Out)
        Return 0
    End Function

    ''' <summary>
    ''' SerieValues go in as written (a number as Double, a text as String); each measure becomes
    ''' one Mix1 point with a channel for each colour it names, a null Ct being undetermined (NaN).
    ''' </summary>
    Private Function ReadRun(ByVal json As String) As CalculationContext
        Dim context As New CalculationContext
        Dim measured As New MeasuredValues
        Using document As JsonDocument = JsonDocument.Parse(json)
            Dim root As JsonElement = document.RootElement
            Dim part As JsonElement
            If root.TryGetProperty("SerieValues", part) Then
                For Each setting As JsonProperty In part.EnumerateObject()
                    context.SerieValues(setting.Name) = If(setting.Value.ValueKind = JsonValueKind.Number, CObj(setting.Value.GetDouble()), setting.Value.GetString())
                Next
            End If
            If root.TryGetProperty("ChannelsInfo", part) Then
                For Each mix As JsonProperty In part.EnumerateObject()
                    context.ChannelsInfo(mix.Name) = New Dictionary(Of String, ChannelInfo)
                    For Each channel As JsonProperty In mix.Value.EnumerateObject()
                        Dim info As JsonElement = channel.Value
                        context.ChannelsInfo(mix.Name)(channel.Name) = New ChannelInfo(info.GetProperty("Name").GetString(),
                            info.GetProperty("ChannelBinding1").GetString(), info.GetProperty("ChannelBinding2").GetString(), info.GetProperty("Vko").GetBoolean())
                    Next
                Next
            End If
            If root.TryGetProperty("Reagents", part) Then
                For Each reagent As JsonProperty In part.EnumerateObject()
                    measured.ReagentValues(reagent.Name) = reagent.Value.EnumerateArray().Select(Function(m) ReadMeasure(m, New Measure)).ToList()
                Next
            End If
            If root.TryGetProperty("Samples", part) Then
                For Each sample As JsonElement In part.EnumerateArray()
                    measured.Samples.Add(ReadMeasure(sample, New SampleMeasure With {.Biomaterial = sample.GetProperty("Biomaterial").GetString()}))
                Next
            End If
        End Using
        context.SourceMeasuredValues = measured
        context.ProcessedMeasuredValues = measured
        context.FilteredMeasuredValues = measured
        Return context
    End Function

    Private Function ReadMeasure(Of T As Measure)(ByVal element As JsonElement, ByVal measure As T) As T
        Dim point As New MeasurePoint
        For Each channel As JsonProperty In element.EnumerateObject()
            If channel.Name <> "Biomaterial" Then
                point.Channels(channel.Name) = New MeasureChannel
                point.Channels(channel.Name).Values("Ct") = If(channel.Value.ValueKind = JsonValueKind.Null, Double.NaN, channel.Value.GetDouble())
            End If
        Next
        measure.Points("Mix1") = point
        Return measure
    End Function

    Private Sub Print(ByVal result As ResultContext, ByVal out As TextWriter)
        out.WriteLine($"Run: {result.RunStatus}; {result.ErrorMessage1}; {result.ErrorMessage2}")
        For Each reagent In result.ReagentResults
            For i As Integer = 0 To reagent.Value.Count - 1
                PrintEndResult($"{reagent.Key} {i + 1}", reagent.Value(i), out)
            Next
        Next
        For i As Integer = 0 To result.SamplesResults.Count - 1
            PrintEndResult($"Sample {i + 1}", result.SamplesResults(i), out)
        Next
        For Each mix In result.AdditionalMixResults
            For Each channel In mix.Value.ChannelResults
                out.WriteLine($"{mix.Key} {channel.Key}: {Values(channel.Value.Results)}")
            Next
        Next
        For Each chart In result.Graphs
            Dim line As GraphLine = chart.Value.Components("CalibrationLine")
            Dim points As GraphPoints = chart.Value.Components("CalibrationPoints")
            out.WriteLine($"{chart.Key}: K {Num(line.K)}, B {Num(line.B)}; points {String.Join(" ", points.Points.Select(Function(p) $"({Num(p.X)}, {Num(p.Y)})"))}")
        Next
    End Sub

    Private Sub PrintEndResult(ByVal title As String, ByVal result As EndResult, ByVal out As TextWriter)
        out.WriteLine(title)
        For Each test In result.TestResults
            Dim digital As DigitalTestResult = test.Value
            Dim prefix As String = If(digital.Prefix = E_DigitalResultPrefix.None, "", digital.Prefix.ToString() & " ")
            out.WriteLine($"  {test.Key}: {prefix}{Num(digital.Result)}, error {digital.IsError}; {digital.ErrorMessage1}; {digital.ErrorMessage2}")
        Next
        out.WriteLine($"  {Values(result.AdditionalResults)}")
        For Each mix In result.AdditionalMixResults
            out.WriteLine($"  {mix.Key} Ct: {String.Join(", ", mix.Value.ChannelResults.Select(Function(c) $"{c.Key} {Num(c.Value.Results("Ct"))}"))}")
        Next
    End Sub

    Private Function Values(ByVal results As Dictionary(Of String, Double)) As String
        Return String.Join(", ", results.Select(Function(r) $"{r.Key} {Num(r.Value)}"))
    End Function

    Private Function Num(ByVal value As Double) As String
        Return value.ToString("0.####", CultureInfo.InvariantCulture)
    End Function

End Module
