Imports CalculationLib
Imports NumericalMethods.Approximation

Partial Public Class Calculator
    Implements ICalculator


#Region " Fields "


    ''' <summary>
    ''' The specification index 1 sits between the two group indexes.
    ''' </summary>
    Private Const tagVkoGroup1Index As Integer = 0
    Private Const tagVkoGroup2Index As Integer = 2
    Private Const tagSpecIndex As Integer = 1

#End Region

End Class
