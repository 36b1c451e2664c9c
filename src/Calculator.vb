Imports CalculationLib
Imports NumericalMethods.Approximation

Partial Public Class Calculator
    Implements ICalculator


#Region " Fields "


    ''' <summary>
    ''' Positions in tagArray: the internal-control channel for Group1 samples (Green), the one
    ''' for Group2 samples (Orange), and the specific channel (Yellow) that sits between them.
    ''' </summary>
    Private Const tagVkoGroup1Index As Integer = 0
    Private Const tagVkoGroup2Index As Integer = 2
    Private Const tagSpecIndex As Integer = 1

#End Region

End Class
