' Stand-in for the maker's NumericalMethods library, which is not to be had: only the members
' that the plug-in calls. The fit and the correlation are handed on to MathNet.Numerics.

Namespace Approximation

    ''' <summary>
    ''' The least-squares line y = Intercept + Slope·x and Pearson's r of the points added. When
    ''' the points do not span two different x values, the line is undetermined and all three are 0.
    ''' </summary>
    Public Class LinearRegression
        Private ReadOnly xs As New List(Of Double)
        Private ReadOnly ys As New List(Of Double)

        Public Sub Add(ByVal x As Double, ByVal y As Double)
            xs.Add(x)
            ys.Add(y)
        End Sub

        Public ReadOnly Property Slope As Double
            Get
                Return Line().B
            End Get
        End Property

        Public ReadOnly Property Intercept As Double
            Get
                Return Line().A
            End Get
        End Property

        Public ReadOnly Property CorrelationCoefficient As Double
            Get
                If Undetermined() Then Return 0.0
                Return Correlation.Pearson(xs, ys)
            End Get
        End Property

        Private Function Line() As (A As Double, B As Double)
            If Undetermined() Then Return (0.0, 0.0)
            Return Fit.Line(xs.ToArray(), ys.ToArray())
        End Function

        Private Function Undetermined() As Boolean
            Return xs.Distinct().Count() < 2
        End Function
    End Class

End Namespace
