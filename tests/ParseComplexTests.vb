<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each use of ParseComplex through Evaluate, then the rules the uses rest on.
''' </summary>
Public Class ParseComplexTests
    Implements IDisposable

    ' The modes are module values shared by every parser: each test puts back what it found.
    Private ReadOnly saved() As Object = {us, sImg, nDec, curBase, angleMode}

    ''' <summary>
    ''' xUnit makes a new instance for each test, so saved holds the globals as they were before
    ''' this test, and Dispose puts them back after it. Test parallelization is off because these
    ''' globals are shared.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        us = saved(0) : sImg = saved(1) : nDec = saved(2) : curBase = saved(3) : angleMode = saved(4)
    End Sub

    ''' <summary>
    ''' Each case is "expression=result", evaluated by the parser given or else by a new one.
    ''' </summary>
    Private Shared Sub Check(parser As ParseComplex, ParamArray cases() As String)
        ' Each case is split at "=", so an expression must not contain "=" itself.
        For Each c As String In cases
            Dim p() As String = c.Split("="c)
            ' Without a given parser, each case gets its own parser. With one, cases share it, so
            ' a directive in one case carries into the next.
            Dim parse As ParseComplex = If(parser, New ParseComplex())
            Dim result As Complex = parse.Evaluate(p(0))
            ' The whole case text is compared, so a failure shows the expression beside the
            ' printed result.
            Assert.Equal(c, p(0) & "=" & result.ToStringComplex(parse.decimals, parse.Imaginary, parse.CultureInfo))
        Next
    End Sub

    Private Shared Function Failure(expression As String) As String
        ' Any exception type is accepted; only its message is returned for the checks.
        Return Assert.ThrowsAny(Of Exception)(Sub() Call New ParseComplex().Evaluate(expression)).Message
    End Function

    Private Shared Function Steps(expression As String) As String()
        Dim parser As New ParseComplex()
        parser.Evaluate(expression)
        ' The detail text ends with vbNewLine, so the split array ends with an empty element,
        ' which the step tests expect.
        Return Split(parser.GetDetail(), vbNewLine)
    End Function

    <Fact>
    Public Sub Arithmetic()
        ' These fix precedence. 2^3^2 is (2^3)^2 = 64 rather than 512, and −2^2 applies the sign
        ' after the power.
        Check(Nothing, "2+3*4=14", "-2^2=-4", "2^3^2=64", "--3=3", "(2)3=8", "3(4)=12", "2i*3=6i", "(1+2i)*(3+4i)=-5+10i", "2sqrt(9)=6")
    End Sub

    <Fact>
    Public Sub FunctionsGivePrincipalValues()
        Dim cases = {("logtwo(8)", 3.0, 0.0), ("logten(1000)", 3.0, 0.0), ("acosh(2)", Math.Acosh(2), 0.0),
            ("acoth(2)", Math.Atanh(0.5), 0.0), ("acsch(2)", Math.Asinh(0.5), 0.0), ("asech(0.5)", Math.Acosh(2), 0.0),
            ("asinh(-2)", Math.Asinh(-2), 0.0), ("atanh(0.5)", Math.Atanh(0.5), 0.0), ("floor(2.7)", 2.0, 0.0),
            ("round(2.5)", 2.0, 0.0), ("norm(3+4i)", 25.0, 0.0), ("conj(1+2i)", 1.0, -2.0), ("coth(1)", 1 / Math.Tanh(1), 0.0),
            ("csch(1)", 1 / Math.Sinh(1), 0.0), ("sech(1)", 1 / Math.Cosh(1), 0.0), ("acos(0.5)", Math.Acos(0.5), 0.0),
            ("acot(2)", Math.Atan(0.5), 0.0), ("acsc(2)", Math.Asin(0.5), 0.0), ("asec(2)", Math.Acos(0.5), 0.0),
            ("asin(0.5)", Math.Asin(0.5), 0.0), ("atan(2)", Math.Atan(2), 0.0), ("cosh(1)", Math.Cosh(1), 0.0),
            ("sign(-3)", -1.0, 0.0), ("sinh(1)", Math.Sinh(1), 0.0), ("sqrt(-4)", 0.0, 2.0), ("tanh(1)", Math.Tanh(1), 0.0),
            ("abs(3+4i)", 5.0, 0.0), ("cos(1)", Math.Cos(1), 0.0), ("cot(1)", 1 / Math.Tan(1), 0.0), ("csc(1)", 1 / Math.Sin(1), 0.0),
            ("exp(1)", Math.E, 0.0), ("log(100)", Math.Log(100), 0.0), ("sec(1)", 1 / Math.Cos(1), 0.0), ("sin(1)", Math.Sin(1), 0.0),
            ("sqr(9)", 3.0, 0.0), ("tan(1)", Math.Tan(1), 0.0), ("ln(-1)", 0.0, Math.PI), ("re(1+2i)", 1.0, 0.0), ("im(1+2i)", 0.0, 2.0),
            ("acosh(0.5)", 0.0, Math.PI / 3)}
        ' Every name in sImFn must have a case here, so a function added without a case fails this
        ' test.
        For Each name As String In New ParseComplex().sImFn.Split("|"c)
            Assert.Contains(cases, Function(c) c.Item1.StartsWith(name & "("))
        Next
        For Each c In cases
            Dim z As Complex = New ParseComplex().Evaluate(c.Item1)
            ' Both parts must match within 1e−12.
            Assert.True(Math.Abs(z.pRe.ToDouble - c.Item2) < 0.000000000001 AndAlso Math.Abs(z.pIm.ToDouble - c.Item3) < 0.000000000001, c.Item1)
        Next
        ' These check the printed form: ln(−1) shows π to 15 significant digits on the imaginary
        ' part.
        Check(Nothing, "logtwo(8)=3", "sqrt(-4)=2i", "ln(-1)=3.14159265358979i", "round(2.5)=2", "conj(1+2i)=1-2i")
        Failure("floor(2+i)")
        Assert.Equal(Math.PI / 2, ParseComplex.EvalFn("arg", Complex.i).ToDouble, 12)
        Assert.Equal(5.0, ParseComplex.EvalFn("mod", New Complex(3, 4)).ToDouble, 12)
    End Sub

    <Fact>
    Public Sub AngleModesScaleArguments()
        ' &rad sin(90) takes 90 radians. &deg asin(1) gives 90, so inverse results are converted
        ' back. sqrt is not scaled at all.
        Check(Nothing, "&deg sin(90)=1", "&grad cos(100)=0", "&rad sin(90)=0.893996663600558", "&deg sqrt(4)=2", "&deg asin(1)=90")
    End Sub

    <Fact>
    Public Sub NumberBases()
        ' 1A.8 in hex is 26 + 8/16 = 26.5, and the group comma in 1,234.5 is skipped.
        Check(Nothing, "&h 1A.8=26.5", "&b 101=5", "&o 17=15", "&h 0ff=255", "&d 1,234.5=1234.5")
        ' Octal 1.4 is 1 + 4/8 = 1.5, printed with the it-IT comma.
        Check(New ParseComplex(New Globalization.CultureInfo("it-IT")), "&o 1.4=1,5")
        ' A hex literal that starts with a letter is not read as a number, while 0ff is.
        Assert.Contains(" [ ff ] ", Failure("&h ff"))
        Assert.Contains(" [ 19 ] ", Failure("&o 19"))
    End Sub

    <Fact>
    Public Sub LogicBitsModAndFactorial()
        ' mod keeps the dividend's sign (−7 mod 3 = −1) and binds tighter than both + and *: 2*3
        ' mod 2 is 2*(3 mod 2) = 2.
        Check(Nothing, "5!=120", "0!=1", "7.5 mod 2=1.5", "-7 mod 3=-1", "7 mod 2+1=2", "2*3 mod 2=2", "not 5=-6", "1<<4=16", "3 xor 5=6")
        ' Only a whole number has a factorial, and the error marks the "!".
        Assert.Contains(" [ ! ] ", Failure("2.5!"))
        Failure("(1+i) mod 2")
    End Sub

    <Fact>
    Public Sub ConstantsAndVariables()
        Dim parser As New ParseComplex()
        parser.vars("x") = New Complex(3)
        Check(parser, "e=2.71828182845905", "pi=3.14159265358979", "x!=6", "2x=6")
        Dim d As New Dictionary(Of String, Complex) From {{"x", New Complex(5)}}
        ' With x = 5, 10 is the value of 2x.
        Assert.Equal(10.0, parser.Evaluate(d).ToDouble)
        Assert.Contains(" [ z ] ", Failure("z+1"))
    End Sub

    <Fact>
    Public Sub Culture()
        Check(New ParseComplex(New Globalization.CultureInfo("en-US")), "1,234.5e2=123450")
        Dim parser As New ParseComplex()
        ' The &culture directive stays on the parser, so the second case, which has no directive,
        ' still reads "2,5" as 2.5.
        Check(parser, "&culture it-IT 2,5*2=5", "2,5*1=2,5")
        Assert.Equal("it-IT", parser.CultureInfo.Name)
    End Sub

    <Fact>
    Public Sub ImaginaryUnit()
        Check(Nothing, "&j 2j=2j", "&i 3i=3i")
        Dim parser As New ParseComplex() With {.Imaginary = "j"}
        parser.Imaginary = "k"
        Assert.Equal("i", parser.Imaginary)
    End Sub

    <Fact>
    Public Sub OutputDecimals()
        Check(Nothing, "&dec 2 pi=3.14", "&dec 20 pi=3.14159265358979")
        Dim parser As New ParseComplex() With {.decimals = 20}
        ' Asking for 20 decimals stores 15.
        Assert.Equal(15, parser.decimals)
        ' 0.123 rounded to 1 decimal prints as 0,1 in it-IT.
        Assert.Equal("0,1+2i", New Complex(0.123, 2).ToStringComplex(1, "i", New Globalization.CultureInfo("it-IT")))
    End Sub

    <Fact>
    Public Sub StepDetail()
        ' Each step brackets the sub-expression being worked on, then shows its value in place.
        Assert.Equal({"2+ [ 3*4 ] ", "2+ [ 12 ] ", " [ 2+12 ] ", " [ 14 ] ", ""}, Steps("&detail 2+3*4"))
    End Sub

    <Fact>
    Public Sub StepDetailOfComplexOperationsSignsAndFactorials()
        Dim product() As String = Steps("&detail (1+2i)*(3+4i)")
        ' The last four lines are the product formula, the worked terms, the result and the
        ' trailing empty line.
        Assert.Equal({" [(1*3-2*4)+(1*4+2*3)i] ", " [(3-8)+(4+6)i] ", " [ -5+10i ] ", ""}, product.Skip(product.Length - 4))
        Assert.Contains(" [((1*3+2*4)+(2*3-1*4)i)/(3^2+4^2)] ", Steps("&detail (1+2i)/(3+4i)"))
        Assert.Contains(" [exp((1+i)*ln(1+i))] ", Steps("&detail (1+i)^(1+i)"))
        Assert.Equal({" [ -2^2 ] ", " [ -4 ] ", ""}, Steps("&detail -2^2"))
        Assert.Equal({"2+ [ 5! ] ", "2+ [ 120 ] ", " [ 2+120 ] ", " [ 122 ] ", ""}, Steps("&detail 2+5!"))
    End Sub

    <Fact>
    Public Sub Substitutions()
        Check(Nothing, "2**3=8", "6×7=42", "8÷2=4")
    End Sub

    <Fact>
    Public Sub ErrorsMarkTheirPlace()
        Assert.Equal(Msg10.Num(100), Failure(""))
        Assert.Equal(String.Format(Msg10.Num(101), "'('"), Failure("(2+3"))
        Assert.Equal(Msg10.Num(102) & " 2+3 [ ) ] ", Failure("2+3)"))
        Assert.Equal(String.Format(Msg10.Num(5), "2+ [ # ] "), Failure("2+#"))
    End Sub

    <Fact>
    Public Sub ErrorRules()
        Check(Nothing, "(2+3)*2=10")
        Assert.Equal(Msg10.Num(102) & " 2+3 [ $ ] ", Failure("2+3 $"))
        Assert.EndsWith("+ [ # ] ", Failure("3(4)+#"))
    End Sub

    <Fact>
    Public Sub ResultsPrintInTheFormTheParserReads()
        ' ((−2)^2) mod 3 works because a real power with a real value stays real, and mod accepts
        ' only real operands.
        Check(Nothing, "(1+2i)^2=-3+4i", "0.1+0.2=0.3", "-2i+1=1-2i", "i=i", "-1e-20=0", "((-2)^2) mod 3=1", "2^-1=0.5")
    End Sub
End Class
