''' <summary>
''' Evaluates each command-line argument with one parser and prints the result and its steps.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim parser As New ParseComplex()
        For Each expression As String In args
            Try
                Dim result As Complex = parser.Evaluate(expression)
                Console.WriteLine(result.ToStringComplex(parser.decimals, parser.Imaginary, parser.CultureInfo))
                Console.Write(parser.GetDetail())
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        Next
    End Sub
End Module
