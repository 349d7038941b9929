''' <summary>
''' One part of a complex number.
''' </summary>
Public Class Rational
    Private ReadOnly value As Double

    Public Sub New(ByVal value As Double)
        Me.value = value
    End Sub

    Public Function ToDouble() As Double
        Return value
    End Function

    Public Function IsZero() As Boolean
        Return value = 0
    End Function
End Class
