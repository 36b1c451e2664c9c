' Stand-in for the host program's CalculationLib, which is not to be had: only the members that
' the plug-in uses. Compiled into the plug-in itself (src/Calculator.vbproj), as ICalculator names
' the plug-in's own types.
Namespace Global.CalculationLib

    ''' <summary>
    ''' What the host hands the plug-in for one run.
    ''' </summary>
    Public Class CalculationContext
        Public SerieValues As New Dictionary(Of String, Object)
        ''' <summary>Mix name → channel name → channel.</summary>
        Public ChannelsInfo As New Dictionary(Of String, Dictionary(Of String, ChannelInfo))
        Public SourceMeasuredValues As New MeasuredValues
        Public ProcessedMeasuredValues As New MeasuredValues
        Public FilteredMeasuredValues As New MeasuredValues
    End Class

    Public Class ChannelInfo
        Public Name As String
        Public ChannelBinding1 As String
        Public ChannelBinding2 As String
        Private ReadOnly vko As Boolean

        Public Sub New(ByVal name As String, ByVal channelBinding1 As String, ByVal channelBinding2 As String, ByVal vko As Boolean)
            Me.Name = name
            Me.ChannelBinding1 = channelBinding1
            Me.ChannelBinding2 = channelBinding2
            Me.vko = vko
        End Sub

        ''' <summary>True for the channel of the internal control (VKO).</summary>
        Public Function IsVko() As Boolean
            Return vko
        End Function
    End Class

    ''' <summary>
    ''' One set of measurements of the run: source, processed or filtered.
    ''' </summary>
    Public Class MeasuredValues
        Public RunValues As New Dictionary(Of String, Object)
        ''' <summary>Reagent name → its repeats.</summary>
        Public ReagentValues As New Dictionary(Of String, List(Of Measure))
        Public Samples As New List(Of SampleMeasure)
    End Class

    Public Class Measure
        ''' <summary>Point (mix) name → point.</summary>
        Public Points As New Dictionary(Of String, MeasurePoint)
    End Class

    Public Class SampleMeasure
        Inherits Measure
        Public Age As Double
        Public Sex As E_Sex
        Public Biomaterial As String
    End Class

    Public Class MeasurePoint
        ''' <summary>Channel name → channel.</summary>
        Public Channels As New Dictionary(Of String, MeasureChannel)
    End Class

    Public Class MeasureChannel
        ''' <summary>Holds "Ct" (Double, NaN when undetermined) and "FluorescenceValues" (Double()).</summary>
        Public Values As New Dictionary(Of String, Object)
    End Class

    Public Enum E_Sex
        NotDetermined = 0
        Male = 1
        Female = 2
    End Enum

End Namespace
