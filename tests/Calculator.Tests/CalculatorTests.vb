Public Class CalculatorTests
    Private Const U As Double = RunBuilder.U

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
End Class
