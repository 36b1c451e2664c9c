' Stand-in for the host program's CalculationLib, which is not to be had: only the members that
' the plug-in uses. Compiled into the plug-in itself (src/Calculator.vbproj), as ICalculator names
' the plug-in's own types.
Namespace Global.CalculationLib

    ''' <summary>
    ''' What the plug-in hands back to the host for one run.
    ''' </summary>
    Public Class ResultContext
        Public RunStatus As E_RunStatus
        Public ErrorMessage1 As String
        Public ErrorMessage2 As String
        ''' <summary>Reagent name → one result a repeat.</summary>
        Public ReagentResults As New Dictionary(Of String, List(Of EndResult))
        Public SamplesResults As New List(Of EndResult)
        ''' <summary>Mix name → the run's results for its channels.</summary>
        Public AdditionalMixResults As New Dictionary(Of String, AdditionalResultForMix)
        ''' <summary>Chart name → chart.</summary>
        Public Graphs As New Dictionary(Of String, GraphContext)
    End Class

    Public Class EndResult
        Public TestResults As New Dictionary(Of String, TestResult)
        Public AdditionalResults As New Dictionary(Of String, Double)
        Public AdditionalMixResults As New Dictionary(Of String, AdditionalResultForMix)
    End Class

    Public Class AdditionalResultForMix
        Public ChannelResults As New Dictionary(Of String, AdditionalResultForChannel)
    End Class

    Public Class AdditionalResultForChannel
        Public Results As New Dictionary(Of String, Double)
    End Class

    Public Class GraphContext
        ''' <summary>Component name → a GraphComponents object.</summary>
        Public Components As New Dictionary(Of String, Object)
    End Class

    Public Class TestResult
        Public IsError As Boolean
        Public ErrorMessage1 As String
        Public ErrorMessage2 As String
    End Class

    Public Class DigitalTestResult
        Inherits TestResult
        Public Result As Double
        Public Prefix As E_DigitalResultPrefix
    End Class

    Public Enum E_DigitalResultPrefix
        ''' <summary>No prefix: the value is shown as it is.</summary>
        None = 0
        Less = 1
        More = 2
    End Enum

    Public Enum E_RunStatus
        RunOK = 0
        CommonFail = 1
    End Enum

End Namespace

Namespace Global.CalculationLib.GraphComponents

    Public Class GraphLine
        Public K As Double
        Public B As Double
    End Class

    Public Class GraphPoints
        Public Points As New List(Of GraphPoint)
    End Class

    Public Class GraphPoint
        Public X As Double
        Public Y As Double
    End Class

End Namespace
