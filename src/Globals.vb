''' <summary>
''' The parser's modes, shared by every ParseComplex instance: EvalFn is Shared and reads angleMode.
''' </summary>
Public Module Globals
    Public us As Globalization.CultureInfo = New Globalization.CultureInfo("en-US")
    Public sImg As String = "i"
    Public nDec As Integer = 15
    Public curBase As Base = Base.Decimal
    Public angleMode As AngleModes = AngleModes.radians

    ''' <summary>
    ''' Regex-escaped patterns, each replaced by the same index of vSubstituteBy before reading.
    ''' </summary>
    Public vSubstitute() As String = {"\*\*", "\×", "\÷"}
    Public vSubstituteBy() As String = {"^", "*", "/"}
    ''' <summary>
    ''' Directives that Substitute handles and removes from the text: &amp;culture NAME and &amp;detail.
    ''' </summary>
    Public vExtendSubstitute() As String = {"&culture\s*(?<cult>[a-z]{2,3}(-[a-z]{2,4})?)", "&detail"}

    ''' <summary>
    ''' The order of every Select Case on it.
    ''' </summary>
    Public Enum Base
        Hexadecimal
        [Decimal]
        Octal
        Binary
    End Enum

    Public Enum AngleModes
        radians
        degree
        gradian
    End Enum
End Module

''' <summary>
''' The parser's messages by number.
''' </summary>
Public Class Msg10
    Public Shared Function Num(ByVal n As Integer) As String
        Select Case n
            Case 5 : Return "The token in brackets can't be read: {0}"
            Case 100 : Return "The expression is empty."
            Case 101 : Return "Unbalanced parenthesis: a {0} is never closed."
            Case 102 : Return "The expression was not read to its end:"
        End Select
        Return "Error " & n
    End Function
End Class
