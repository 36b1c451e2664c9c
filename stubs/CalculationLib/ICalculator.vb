' Stand-in for the host program's CalculationLib, which is not to be had: only the members that
' the plug-in uses. ExecuteCalculate names the plug-in's own nested types, so these files are
' compiled into the plug-in itself (src/Calculator.vbproj) rather than into an assembly of their own.
Namespace Global.CalculationLib

    ''' <summary>
    ''' What the host calls on a calculation plug-in.
    ''' </summary>
    Public Interface ICalculator
        Function Calculate(ByVal context As CalculationContext) As ResultContext
        Function ExecuteCalculate(ByVal SerieValues As Global.Calculator.Calculator.SerieData,
                                  ByVal SrcRunResults As Global.Calculator.Calculator.RunResultsData,
                                  ByVal ProcessedRunResults As Global.Calculator.Calculator.RunResultsData,
                                  ByVal FilteredRunResults As Global.Calculator.Calculator.RunResultsData) As Global.Calculator.Calculator.EndResultsData
    End Interface

End Namespace
