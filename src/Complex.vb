''' <summary>
''' A complex number with Rational parts. The functions hand on to System.Numerics.Complex and give
''' principal values.
''' </summary>
Public Class Complex
    Public pRe As Rational
    Public pIm As Rational
    ''' <summary>
    ''' Step detail: when detail is set, * / and ^ write their intermediate lines into the left
    ''' operand's sDetail, joined with vbNewLine, numbers in CI, the last line the result.
    ''' </summary>
    Public CI As Globalization.CultureInfo
    ''' <summary>
    ''' When True, the *, / and ^ operators write step lines into this operand's sDetail. A fresh
    ''' Complex starts with it False, so the One and Zero factories never record steps.
    ''' </summary>
    Public detail As Boolean
    ''' <summary>
    ''' Each SetDetail call replaces this text, so only the latest operation's lines survive on a
    ''' given left operand.
    ''' </summary>
    Public sDetail As String = ""

    Public Sub New(ByVal re As Double)
        Me.New(re, 0R)
    End Sub

    Public Sub New(ByVal re As Double, ByVal im As Double)
        Me.New(New Rational(re), New Rational(im))
    End Sub

    Public Sub New(ByVal re As Rational, ByVal im As Rational)
        pRe = re : pIm = im
    End Sub

    ''' <summary>
    ''' The copy shares its parts with c. Rational keeps a ReadOnly value, so a later opChgSgn on
    ''' either object only rebinds its own fields and cannot change the other.
    ''' </summary>
    Public Sub New(ByVal c As Complex)
        Me.New(c.pRe, c.pIm)
    End Sub

    ' Each is a fresh value, since opChgSgn changes a value in place.
    Public Shared Function Zero() As Complex
        Return New Complex(0R)
    End Function

    Public Shared Function One() As Complex
        Return New Complex(1R)
    End Function

    Public Shared Function i() As Complex
        Return New Complex(0R, 1R)
    End Function

    Public Shared Function OneHalf() As Complex
        Return New Complex(0.5R)
    End Function

    ''' <summary>
    ''' A -0 imaginary part also counts as real, since -0 = 0 is True.
    ''' </summary>
    Public Function IsReal() As Boolean
        Return pIm.IsZero
    End Function

    Public Function IsZero() As Boolean
        Return pRe.IsZero AndAlso pIm.IsZero
    End Function

    ''' <summary>
    ''' The real part.
    ''' </summary>
    Public Function ToDouble() As Double
        Return pRe.ToDouble
    End Function

    Public Sub opChgSgn()
        ' The negation is built through the unary operator and its parts are copied back, so the
        ' object's identity and its detail fields stay as they were.
        Dim negative As Complex = -Me
        pRe = negative.pRe : pIm = negative.pIm
    End Sub

    Public Shared Operator +(ByVal a As Complex, ByVal b As Complex) As Complex
        ' Adds part by part in Double and records no step lines.
        Return New Complex(a.pRe.ToDouble + b.pRe.ToDouble, a.pIm.ToDouble + b.pIm.ToDouble)
    End Operator

    Public Shared Operator -(ByVal a As Complex, ByVal b As Complex) As Complex
        Return New Complex(a.pRe.ToDouble - b.pRe.ToDouble, a.pIm.ToDouble - b.pIm.ToDouble)
    End Operator

    ''' <summary>
    ''' 0 - x keeps a zero part +0, so -1 lies on the upper side of the cut: ln(-1) is πi.
    ''' </summary>
    Public Shared Operator -(ByVal a As Complex) As Complex
        Return New Complex(0 - a.pRe.ToDouble, 0 - a.pIm.ToDouble)
    End Operator

    Public Shared Operator *(ByVal a As Complex, ByVal b As Complex) As Complex
        Dim ar As Double = a.pRe.ToDouble, ai As Double = a.pIm.ToDouble
        Dim br As Double = b.pRe.ToDouble, bi As Double = b.pIm.ToDouble
        ' (ar+ai·i)(br+bi·i) expands to (ar·br−ai·bi)+(ar·bi+ai·br)i. For (1+2i)(3+4i) that is
        ' (3−8)+(4+6)i = −5+10i.
        Dim r As New Complex(ar * br - ai * bi, ar * bi + ai * br)
        ' The lines go to the left operand a, not to r, so the caller reads them from a.sDetail.
        If a.detail Then
            a.SetDetail("(" & a.Num(ar) & "*" & a.Num(br) & "-" & a.Num(ai) & "*" & a.Num(bi) & ")+(" &
                        a.Num(ar) & "*" & a.Num(bi) & "+" & a.Num(ai) & "*" & a.Num(br) & ")" & sImg,
                        "(" & a.Num(ar * br) & "-" & a.Num(ai * bi) & ")+(" & a.Num(ar * bi) & "+" & a.Num(ai * br) & ")" & sImg, r)
        End If
        Return r
    End Operator

    Public Shared Operator *(ByVal a As Complex, ByVal b As Double) As Complex
        Return a * New Complex(b)
    End Operator

    Public Shared Operator /(ByVal a As Complex, ByVal b As Complex) As Complex
        ' The value comes from Numerics.Complex.Divide; the detail lines only show the textbook
        ' formula. For (1+2i)/(3+4i) they show (3+8)+(6−4)i over 25, giving 0.44+0.08i.
        Dim r As Complex = FromNumerics(Numerics.Complex.Divide(a.ToNumerics, b.ToNumerics))
        If a.detail Then
            Dim ar As Double = a.pRe.ToDouble, ai As Double = a.pIm.ToDouble
            Dim br As Double = b.pRe.ToDouble, bi As Double = b.pIm.ToDouble
            a.SetDetail("((" & a.Num(ar) & "*" & a.Num(br) & "+" & a.Num(ai) & "*" & a.Num(bi) & ")+(" &
                        a.Num(ai) & "*" & a.Num(br) & "-" & a.Num(ar) & "*" & a.Num(bi) & ")" & sImg & ")/(" &
                        a.Num(br) & "^2+" & a.Num(bi) & "^2)",
                        "(" & a.Show(New Complex(ar * br + ai * bi, ai * br - ar * bi)) & ")/" & a.Num(br * br + bi * bi), r)
        End If
        Return r
    End Operator

    Public Shared Operator /(ByVal a As Complex, ByVal b As Double) As Complex
        Return a / New Complex(b)
    End Operator

    Public Shared Operator ^(ByVal a As Complex, ByVal b As Complex) As Complex
        Dim r As Complex
        ' A negative base with a non-integer exponent skips this branch and takes the complex
        ' principal value instead. For example, (−8)^(1/3) is not −2.
        If a.IsReal AndAlso b.IsReal AndAlso (a.ToDouble >= 0 OrElse b.ToDouble = Math.Floor(b.ToDouble)) Then
            ' A real power that has a real value stays exactly real: (-2)^2 is 4.
            r = New Complex(Math.Pow(a.ToDouble, b.ToDouble))
        ElseIf b.IsReal AndAlso b.ToDouble = 0.5 Then
            ' Numerics.Complex.Sqrt handles the half power, including a complex or negative base
            ' such as sqrt(−4), which gives 2i. opASinH and opACosH reach this branch through
            ' OneHalf.
            r = FromNumerics(Numerics.Complex.Sqrt(a.ToNumerics))
        Else
            r = FromNumerics(Numerics.Complex.Pow(a.ToNumerics, b.ToNumerics))
        End If
        If a.detail Then
            ' The formula exp(b·ln a) is shown whichever branch produced r.
            a.SetDetail("exp((" & a.Show(b) & ")*ln(" & a.Show(a) & "))", "exp(" & a.Show(b * opLn(a)) & ")", r)
        End If
        Return r
    End Operator

    ''' <summary>
    ''' The square of the modulus: norm(3+4i) = 25.
    ''' </summary>
    Public Function opNorm() As Double
        Return pRe.ToDouble ^ 2 + pIm.ToDouble ^ 2
    End Function

    Public Function opModulo() As Double
        ' The modulus: for 3+4i it is 5.
        Return Numerics.Complex.Abs(ToNumerics)
    End Function

    Public Function opAbs() As Complex
        ' The modulus is wrapped as a real Complex so it can be returned where a Complex result is
        ' expected.
        Return New Complex(opModulo)
    End Function

    Public Shared Function opLn(ByVal z As Complex) As Complex
        Return FromNumerics(Numerics.Complex.Log(z.ToNumerics))
    End Function

    Public Shared Function opExp(ByVal z As Complex) As Complex
        Return FromNumerics(Numerics.Complex.Exp(z.ToNumerics))
    End Function

    Public Shared Function opSin(ByVal z As Complex) As Complex
        Return FromNumerics(Numerics.Complex.Sin(z.ToNumerics))
    End Function

    Public Shared Function opCos(ByVal z As Complex) As Complex
        Return FromNumerics(Numerics.Complex.Cos(z.ToNumerics))
    End Function

    Public Shared Function optan(ByVal z As Complex) As Complex
        Return FromNumerics(Numerics.Complex.Tan(z.ToNumerics))
    End Function

    Public Shared Function opCot(ByVal z As Complex) As Complex
        ' Every reciprocal function goes through the Complex division operator with a fresh One,
        ' so it writes no step detail.
        Return One / optan(z)
    End Function

    Public Shared Function opSec(ByVal z As Complex) As Complex
        Return One / opCos(z)
    End Function

    Public Shared Function opCsc(ByVal z As Complex) As Complex
        Return One / opSin(z)
    End Function

    Public Shared Function opSinH(ByVal z As Complex) As Complex
        Return FromNumerics(Numerics.Complex.Sinh(z.ToNumerics))
    End Function

    Public Shared Function opCosH(ByVal z As Complex) As Complex
        Return FromNumerics(Numerics.Complex.Cosh(z.ToNumerics))
    End Function

    Public Shared Function optanh(ByVal z As Complex) As Complex
        Return FromNumerics(Numerics.Complex.Tanh(z.ToNumerics))
    End Function

    Public Shared Function opCotH(ByVal z As Complex) As Complex
        Return One / optanh(z)
    End Function

    Public Shared Function opSecH(ByVal z As Complex) As Complex
        Return One / opCosH(z)
    End Function

    Public Shared Function opCscH(ByVal z As Complex) As Complex
        Return One / opSinH(z)
    End Function

    Public Shared Function opASin(ByVal z As Complex) As Complex
        Return FromNumerics(Numerics.Complex.Asin(z.ToNumerics))
    End Function

    Public Shared Function opACos(ByVal z As Complex) As Complex
        Return FromNumerics(Numerics.Complex.Acos(z.ToNumerics))
    End Function

    Public Shared Function opAtan(ByVal z As Complex) As Complex
        Return FromNumerics(Numerics.Complex.Atan(z.ToNumerics))
    End Function

    Public Shared Function opASec(ByVal z As Complex) As Complex
        ' asec(2) is evaluated as acos(0.5), which is π/3.
        Return opACos(One / z)
    End Function

    Public Shared Function opASinH(ByVal z As Complex) As Complex
        ' For z = −2 this gives ln(−2 + √5) = ln(0.236…) ≈ −1.4436, which is asinh(−2).
        Return opLn(z + (z * z + One) ^ OneHalf)
    End Function

    Public Shared Function opACosH(ByVal z As Complex) As Complex
        ' Taking the two roots separately keeps the principal branch below 1. For z = 0.5, √1.5 ·
        ' √−0.5 = 1.2247 · 0.7071i = 0.866i, and ln(0.5+0.866i) = πi/3.
        Return opLn(z + (z + One) ^ OneHalf * (z - One) ^ OneHalf)
    End Function

    Public Shared Function opAtanH(ByVal z As Complex) As Complex
        ' For z = 0.5, (ln 1.5 − ln 0.5)/2 = (ln 3)/2 ≈ 0.5493.
        Return (opLn(One + z) - opLn(One - z)) / 2.0
    End Function

    Public Shared Function opACotH(ByVal z As Complex) As Complex
        ' acoth(2) becomes atanh(0.5).
        Return opAtanH(One / z)
    End Function

    Public Shared Function opACscH(ByVal z As Complex) As Complex
        Return opASinH(One / z)
    End Function

    Public Shared Function opASecH(ByVal z As Complex) As Complex
        Return opACosH(One / z)
    End Function

    Public Shared Function opConjugate(ByVal z As Complex) As Complex
        ' The real part object is reused and only the imaginary part is negated. A zero imaginary
        ' part becomes −0, which FormatPart prints as 0.
        Return New Complex(z.pRe, New Rational(-z.pIm.ToDouble))
    End Function

    Public Shared Function opArg(ByVal z As Complex) As Complex
        ' Atan2(im, re) gives a value in (−π, π]: arg(i) = π/2, and arg(−1) with a +0 imaginary
        ' part is π.
        Return New Complex(Math.Atan2(z.pIm.ToDouble, z.pRe.ToDouble))
    End Function

    ''' <summary>
    ''' The value in the form the parser reads back: 14, -5+10i, 2i, 1-2i.
    ''' </summary>
    Public Function ToStringComplex(ByVal decimals As Integer, ByVal imaginary As String, ByVal culture As Globalization.CultureInfo) As String
        Dim re As String = FormatPart(pRe.ToDouble, decimals, culture)
        Dim im As String = FormatPart(pIm.ToDouble, decimals, culture)
        ' The comparisons are made on the formatted, rounded text, so a part that rounds away
        ' counts as zero.
        If im = "0" Then Return re
        ' Only an exact "1" or "-1" is trimmed, leaving "" or "-". So 2+1i prints as 2+i and 1−1i
        ' prints as 1-i, while 11 is untouched.
        If im = "1" OrElse im = "-1" Then im = im.TrimEnd("1"c) 'i rather than 1i
        If re = "0" Then Return im & imaginary
        ' For −5+10i the imaginary text "10" becomes "+10", giving "-5+10i".
        If Not im.StartsWith("-") Then im = "+" & im
        Return re & im & imaginary
    End Function

    Private Shared Function FormatPart(ByVal d As Double, ByVal decimals As Integer, ByVal culture As Globalization.CultureInfo) As String
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        ' A Double's 15 significant digits first, so 0.1+0.2 shows 0.3. Over 15 decimals act as 15.
        d = Math.Round(Double.Parse(d.ToString("G15", inv), inv), Math.Min(decimals, 15))
        ' Rounding can leave −0, for example −1e−20. Since −0 = 0 is True, assigning 0 makes the
        ' output "0" rather than "-0".
        If d = 0 Then d = 0 'never -0
        ' The default format with the given culture sets the decimal sign, so it-IT prints 0.1 as
        ' "0,1".
        Return d.ToString(culture)
    End Function

    Private Function Num(ByVal d As Double) As String
        ' The digit count is the global nDec, shared by every instance, while the culture is this
        ' operand's CI.
        Return FormatPart(d, nDec, CI)
    End Function

    Private Function Show(ByVal c As Complex) As String
        Return c.ToStringComplex(nDec, sImg, CI)
    End Function

    Private Sub SetDetail(ByVal first As String, ByVal second As String, ByVal result As Complex)
        ' The three lines are the formula, the formula with the products worked out, and the
        ' result, joined with vbNewLine.
        sDetail = String.Join(vbNewLine, first, second, Show(result))
    End Sub

    Private Function ToNumerics() As Numerics.Complex
        Return New Numerics.Complex(pRe.ToDouble, pIm.ToDouble)
    End Function

    Private Shared Function FromNumerics(ByVal z As Numerics.Complex) As Complex
        Return New Complex(z.Real, z.Imaginary)
    End Function
End Class
