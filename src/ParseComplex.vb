' Evaluates a text expression over complex numbers by tokenizing it once with one combined regular
' expression and then walking the token array by recursive descent. AddSubs handles + and -,
' MultDiv handles * and /, Pow handles ^, and Token reads numbers, variables, constants,
' parentheses, functions, logic operators, factorials and mode switches. These four share the
' current token m, its index iC and the array mc, and move through them with Advance.
' Evaluate(String) builds mc, so it must run before Evaluate(Dictionary) parses from mc(0). With
' the detail keyword present, each reduced sub-expression is stored as a before/after line pair
' that GetDetail joins.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Parse state lives in fields rather than locals, so one instance evaluates one expression at a
''' time.
''' </summary>
Public Class ParseComplex
    ''' <summary>
    ''' Multiplying an angle by this turns degrees into radians: 90 * π/180 = π/2. centesimal2Rad
    ''' does the same for gradians, where 100 gradians is π/2.
    ''' </summary>
    Public Const degree2Radians As Double = System.Math.PI / 180
    Public Const centesimal2Rad As Double = System.Math.PI / 200
    ''' <summary>
    ''' Function names for the fn token group, joined as a regex alternation. The lookahead added in
    ''' Initialize lets a name match only when no letter or underscore follows it, so "sinx" is read
    ''' as a variable, not as sin of x.
    ''' </summary>
    Public ReadOnly sImFn As String = "logtwo|logten|acosh|acoth|acsch|asech|asinh|atanh|floor|round|norm|conj|coth|csch|sech|acos|acot|acsc|asec|asin|atan|cosh|sign|sinh|sqrt|tanh|abs|cos|cot|csc|exp|log|sec|sin|sqr|tan|ln|re|im"
    Private sNum As String
    Private ReNum As Regex
    Private ReFn As Regex
    Private ReTot As Regex
    Private ReSubstitute As Regex
    Private _signoDecimal As String
    ''' <summary>
    ''' Current token. Advance and InsertOptor keep it equal to mc(iC), and the grammar methods
    ''' branch on its Value and named groups.
    ''' </summary>
    Private m As Text.RegularExpressions.Match
    ''' <summary>
    ''' Token array of the expression, ending in the ESC sentinel token. InsertOptor and
    ''' ChangePattern can resize it while parsing is under way.
    ''' </summary>
    Private mc() As Match
    ''' <summary>
    ''' Copy of mc used for detail output. DoDetail blanks and overwrites its entries, so the text
    ''' shown for later steps carries earlier results.
    ''' </summary>
    Private mcD() As Match
    Private mc1 As Text.RegularExpressions.MatchCollection
    Private iC As Integer
    ''' <summary>
    ''' Counts of opened and closed parentheses, compared by Evaluate after the parse.
    ''' </summary>
    Private LP As Integer
    Private RP As Integer
    ''' <summary>
    ''' The default comparer here is case-sensitive. Evaluate(Dictionary) swaps in the caller's
    ''' dictionary.
    ''' </summary>
    Public vars As Dictionary(Of String, Complex) = New Dictionary(Of String, Complex)
    ''' <summary>
    ''' Set by Substitute when the expression contains the detail keyword. It switches on step
    ''' recording in the grammar methods.
    ''' </summary>
    Private detail As Boolean
    ''' <summary>
    ''' Parallel lists: entry k of lstPre shows a sub-expression in brackets, and entry k of lstPost
    ''' shows the same line with its value in the brackets.
    ''' </summary>
    Private lstPre As List(Of String) = New List(Of String)
    Private lstPost As List(Of String) = New List(Of String)

    Public Sub New()
        ' en-US reads numbers with a dot for decimals and a comma between thousands.
        CultureInfo = New Globalization.CultureInfo("en-US") 'us 
        Initialize()
    End Sub

    Public Sub New(ByVal cultInfo As Globalization.CultureInfo)
        CultureInfo = cultInfo
        Initialize()
    End Sub

    ''' <summary>
    ''' Setting the culture rebuilds every pattern, because the decimal and group separators are
    ''' built into the number regex.
    ''' </summary>
    Public Property CultureInfo As System.Globalization.CultureInfo
        Get
            Return us
        End Get
        Set(value As System.Globalization.CultureInfo)
            us = value
            Initialize()
        End Set
    End Property

    Public Property Imaginary As String
        Get
            Return sImg
        End Get
        Set(value As String)
            ' Any value other than i or j falls back to i. Initialize is rerun so the patterns
            ' match the new unit.
            If value <> "i" AndAlso value <> "j" Then value = "i"
            sImg = value
            Initialize()
        End Set
    End Property

    Public Property decimals() As Integer
        Get
            Return nDec
        End Get
        Set(ByVal Value As Integer)
            ' Out-of-range requests are clamped rather than rejected: -1 and 20 both become 15.
            If Value > 15 OrElse Value < 0 Then Value = 15
            nDec = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds ReNum, the combined tokenizer ReTot and ReSubstitute from the current culture and
    ''' base. It runs again whenever the culture, the imaginary unit or the base changes.
    ''' </summary>
    Private Sub Initialize()
        _signoDecimal = CultureInfo.NumberFormat.NumberDecimalSeparator
        Dim sgMig As String = CultureInfo.NumberFormat.NumberGroupSeparator
        ' Char 160 is the no-break space that some cultures put between thousands. The group
        ' accepts a plain space there as well.
        If Asc(sgMig) = 160 Then 'numeric white space
            sgMig = "( |" & sgMig & ")"
        Else
            sgMig = "\" & sgMig
        End If

        'Decimal
        If curBase = Base.Decimal Then
            '                                                                                                                     \' quenta in birmano
            '                                                      senza migliaia                                  'con migliaia
            '                                                       ↓          ↓       ↓ decimali punto o virgola    ↓      ↓         ↓       ↓
            sNum = "(?<num>((\d{1,3}((" & sgMig & "\d{3})*(?!\d))(\" & _signoDecimal & "[0-9]+)?)|[\d]{1}[\" & _signoDecimal & "\d]*)([eE](\s*)[-+]?[0-9]+)?)"
            '                             exponent                  ↑↑↑↑↑↑↑↑↑↑↑↑↑↑    ↑    ↑↑↑↑↑↑↑↑after
        Else
            ' For bases other than decimal, a number starts with a digit and goes on with dots and
            ' hex digits. The lookahead backs off before "nd", so in "1and2" the number is 1 and
            ' "and" stays an operator.
            sNum = "(?i)(?<num>\d[.0-9a-fA-F]*(?!nd))(?-i)"
        End If
        ' In decimal base the pattern accepts grouped integers such as 1,234,567 with an optional
        ' fraction, or a digit run mixed with decimal separators. Either form can take an
        ' exponent, which may have spaces after the e, as in 2.5e-3 or 1e 5 under en-US.
        ReNum = New Regex(sNum)

        ' Appended to word-like alternatives, so that a function, logic operator or constant
        ' matches only when no letter or underscore follows it.
        Const skip As String = "(?![a-zA-Z_]+)"

        'Detail 
        Dim detailString As String = "(?i)(?<mode>(&dec\s*(?<dec>\d{1,2})|&(rad|deg|grad|[hobdij])))(?-i)"

        'Digits with operators
        Dim numOp As String = "(?i)(?<numop>" & sNum & "|(?<op>[-+*/\^]))(?-i)|\(|\)"
        'Functions
        Dim functions As String = "(?i)(?<fn>" & sImFn & ")" & skip & "(?-i)"
        'Logic operators
        Dim logicOp As String = "(?i)(?<lop>\<\<|\>\>|nand|mod|and|nor|xor|not|or|%|!)" & skip & "(?-i)"
        'Const
        Dim consts As String = "(?<cnt>e|(?i)pi)" & skip
        'Variables
        Dim vars As String = "(?<vars>[_a-zA-Z]\w*)+"
        ' Any leftover non-space character but the end sentinel becomes an "any" token, which
        ' Token rejects with the error position.
        Dim any As String = "(?<any>[^\s←\,\.\e])+|(?<any>\,|\.)+"
        ' Matches the ESC character that Evaluate appends to every expression, so the input ends
        ' in a known token.
        Dim occendi As String = "(?<end>\e)+"
        ' Alternatives are tried left to right at each position. A mode switch therefore wins
        ' first, numbers beat variables ("2e3" is one number) and constants beat variables ("pi").
        ' The any group collects whatever nothing else matched.
        ReTot = New Regex(String.Join("|", detailString, numOp, functions, logicOp, consts, vars, occendi, any))

        'Substitute
        ReSubstitute = New Regex(String.Join("|", vExtendSubstitute) & "|(" & String.Join("|", vSubstitute) & skip & ")", RegexOptions.IgnoreCase)

    End Sub

    ''' <summary>
    ''' Parses the tokens left by the last Evaluate(String) call, using the given dictionary for
    ''' variables. It depends on mc, so an expression must already have been tokenized.
    ''' </summary>
    Public Function Evaluate(vars As Dictionary(Of String, Complex)) As Complex
        Dim c As Complex
        Try
            Me.vars = vars
            ' Counters and detail lists are reset, so a repeated evaluation starts clean and
            ' GetDetail shows only this expression's steps.
            iC = 0
            LP = 0 : RP = 0
            lstPre.Clear() : lstPost.Clear()
            If detail Then
                ' DoDetail rewrites mcD, so the detail output works on a copy and mc stays intact
                ' for parsing.
                ReDim Preserve mcD(mc.Length - 1)
                Array.Copy(mc, mcD, mc.Length) 'preserve original array
            End If
            m = mc(0)
            c = AddSubs()
            ' RP grows only inside Token's "(" branch, so a difference here means a parenthesis
            ' was opened and never closed.
            If LP <> RP Then Throw New Exception(String.Format(Msg10.Num(101), "'('"))
            ' After a full parse, m sits on the sentinel, which is the last token. Stopping
            ' anywhere else leaves tokens unread; a stray ")" in "2)+3", for example, is reported
            ' with its position.
            If iC + 1 < mc.Count Then Throw New Exception(Msg10.Num(102) & " " & ErrorAt(iC))
        Catch ex As Exception
            Throw ex
        End Try
        Return c
    End Function

    Public Function Evaluate(ByVal expression As String) As Complex
        Dim c As Complex
        Try
            If expression.Length = 0 Then Throw New Exception(Msg10.Num(100))
            ' Substitution runs before tokenizing. A culture extension inside it rebuilds ReTot,
            ' so the new separators already apply to the next line.
            expression = ReSubstitute.Replace(expression, AddressOf Substitute)
            mc1 = ReTot.Matches(expression & ChrW(27))
            ReDim mc(mc1.Count - 1)
            mc1.CopyTo(mc, 0)
            c = Evaluate(vars)
        Catch ex As Exception
            Throw ex
        End Try
        Return c
    End Function

    ''' <summary>
    ''' Maps one ReSubstitute match to its replacement: the index found in vSubstitute selects the
    ''' text from the parallel vSubstituteBy array.
    ''' </summary>
    Private Function Substitute(ByVal ms As Text.RegularExpressions.Match) As String
        Dim iSub As Integer
        Try
            iSub = Array.IndexOf(vSubstitute, ms.Value)
            If iSub = -1 Then
                Dim t As String = LCase(ms.Value)
                If Len(ms.Value) = 1 Then
                    ' Single characters are stored in vSubstitute in regex-escaped form, so a
                    ' backslash is put in front for the lookup. "**" likewise needs its escaped
                    ' entry.
                    iSub = Array.IndexOf(vSubstitute, "\" & ms.Value)
                ElseIf ms.Value = "**" Then
                    iSub = Array.IndexOf(vSubstitute, "\*\*")
                Else
                    'extension
                    If ms.Groups("cult").Success Then
                        ' A culture extension switches the culture, which reruns Initialize, and
                        ' is then removed from the expression.
                        CultureInfo = New Globalization.CultureInfo(ms.Groups("cult").Value)
                        Return ""
                    ElseIf InStr(t, "detail") Then
                        ' The detail keyword switches on step recording and leaves no text behind.
                        detail = True
                        Return ""
                    End If
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return vSubstituteBy(iSub)
    End Function

    ''' <summary>
    ''' Sum level: reads a product, then folds each following + or - term into it from left to
    ''' right, so 5-2-1 gives 2.
    ''' </summary>
    Private Function AddSubs() As Complex
        Dim TNum As Complex
        Dim s As Char
        Dim iPre As Integer
        Dim c1 As Complex
        Dim detailAllow, detailNI As Boolean
        Try
            iPre = iC
            c1 = MultDiv()
            Do While InStr("-+", m.Value)
                s = m.Value
                Advance()
                TNum = MultDiv()
                detailAllow = True
                detailNI = False
                ' When both operands are non-real, c1 gets the culture and the detail flag before
                ' the operation, and the generic step is not recorded here. When either operand
                ' equals i, as in 3+i, no step is recorded.
                If detail AndAlso (Not c1.IsReal AndAlso Not TNum.IsReal) Then
                    c1.CI = CultureInfo : c1.detail = True
                    detailAllow = False
                ElseIf (c1 - Complex.i).IsZero OrElse (TNum - Complex.i).IsZero Then
                    detailNI = True
                End If
                If s = "+" Then
                    c1 += TNum
                Else
                    c1 -= TNum
                End If
                ' Assigning Nothing sets the Boolean flag to False, so the stored sum does not
                ' carry it into later steps.
                c1.detail = Nothing
                ' The span from iPre to iC - 1 covers the whole sum so far. For 1+2+3 this records
                ' [ 1+2 ] and then [ 3+3 ], because the first result has already replaced its
                ' tokens in mcD.
                If detail AndAlso detailAllow AndAlso Not detailNI Then DoDetail(iPre, iC - 1, c1)
            Loop


        Catch ex As Exception
            Throw ex
        End Try

        Return c1

    End Function

    ''' <summary>
    ''' Product level: folds * and / over powers from left to right in the same way as AddSubs, so
    ''' 8/2/2 gives 2.
    ''' </summary>
    Private Function MultDiv() As Complex
        Dim TNum As Complex
        Dim s As Char
        Dim iPre As Integer
        Dim c1 As Complex
        Dim c2 As Complex
        Dim detailAllow, detailNI As Boolean
        Try
            iPre = iC
            c1 = Pow()
            Do While InStr("*/", m.Value)
                s = m.Value
                Advance()
                TNum = Pow()
                detailAllow = True
                detailNI = False
                If detail AndAlso (Not c1.IsReal AndAlso Not TNum.IsReal) Then
                    c1.CI = CultureInfo : c1.detail = True
                    detailAllow = False
                ElseIf (c1 - Complex.i).IsZero OrElse (TNum - Complex.i).IsZero Then
                    detailNI = True
                End If
                If s = "*" Then
                    c2 = c1 * TNum
                Else
                    c2 = c1 / TNum
                End If
                ' With both operands non-real, c1.sDetail is passed along as extra intermediate
                ' lines. Otherwise a plain before/after pair is recorded, unless an operand was
                ' exactly i.
                If detail AndAlso Not detailAllow AndAlso Not detailNI Then
                    DoDetail(iPre, iC - 1, c2, c1.sDetail)
                ElseIf detail AndAlso Not detailNI Then
                    DoDetail(iPre, iC - 1, c2)
                End If
                c1 = c2
            Loop
        Catch ex As Exception
            Throw ex
        End Try
        Return c1
    End Function

    ''' <summary>
    ''' Power level: applies each ^ in turn from left to right, so 2^3^2 is (2^3)^2 = 64.
    ''' </summary>
    Private Function Pow() As Complex
        Dim TNum As Complex
        Dim iPre As Integer
        Dim c1 As Complex
        Dim c2 As Complex
        ' Receives the unary sign that Token found before the base. It is applied only after the
        ' powers, so -2^2 gives -(2^2) = -4.
        Dim sign As Integer = 1
        Dim multOptor As Boolean
        Try
            iPre = iC
            c1 = Token(sign)
            multOptor = False
            Do While InStr("^", m.Value)
                Advance()
                Dim exp As Integer = 1
                TNum = Token(exp)
                ' exp comes back as -1 when the exponent was preceded by an odd number of minus
                ' signs. In that case opChgSgn is applied to it before the power is taken.
                If exp = -1 Then TNum.opChgSgn()
                If detail Then
                    If Not c1.IsReal AndAlso Not TNum.IsReal Then
                        c1.CI = CultureInfo : c1.detail = True
                    End If
                End If
                c2 = c1 ^ TNum
                ' The flag is set on c1 only above, when detail is on and both operands are
                ' non-real; the operation's sDetail text then goes along as intermediate lines.
                If c1.detail Then DoDetail(iPre, iC - 1, c2, c1.sDetail)
                c1 = c2
                multOptor = True
            Loop
            ' Records one summary step for the whole power chain, with the deferred sign folded
            ' into the value shown.
            If detail AndAlso multOptor Then DoDetail(iPre, iC - 1, c1 * CDbl(sign))

        Catch ex As Exception
            Throw ex
        End Try

        If sign = -1 Then Return -c1 Else Return c1
    End Function

    ''' <summary>
    ''' Turns an implicit operator into a real token. It grows mc by one, shifts the tokens from iC
    ''' onward one place to the right, and puts a new "*" or "^" match at iC, so the caller's loop
    ''' sees an operator next. mcD gets the same insertion so that indexes stay aligned.
    ''' </summary>
    Private Sub InsertOptor(ByVal sOptor As Object)
        Dim i As Integer
        ReDim Preserve mc(mc.Length)
        For i = mc.Count - 1 To iC Step -1
            mc(i) = mc(i - 1)
        Next
        ' Matching the operator text produces a Match whose op group succeeds, just like a
        ' tokenized operator.
        m = Regex.Match(sOptor, "(?<op>[*\^])")
        mc(iC) = m
        If detail Then
            ReDim Preserve mcD(mcD.Length)
            For i = mcD.Count - 1 To iC Step -1
                mcD(i) = mcD(i - 1)
            Next
            mcD(iC) = Regex.Match(sOptor, "(?<op>[*\^])")
        End If
    End Sub
    Private Sub Advance()
        iC += 1 : m = mc(iC)
    End Sub

    ''' <summary>
    ''' Reads one operand together with everything that binds tighter than ^: mode switches, a
    ''' parenthesised sum, a number, variable, constant or signed operand, a function applied to the
    ''' next operand, or a logic operator or factorial after it. Leading + and - are not applied
    ''' here; they are returned through sign.
    ''' </summary>
    Private Function Token(Optional ByRef sign As Integer = 1) As Complex
        Dim TNum As Complex = Complex.Zero
        Dim iPre As Integer = iC
        '******************************************************************************************
        '&deg &rad &grad Angle-Mode                                                                *
        '&h                 Hexadecimal mode                                                       *
        '&d                 Decimal mode                                                           *
        '&o                 Octal mode                                                             *
        '&b                 Binary mode                                                            *
        '&i                 Imaginary unit now is "i"                                              *
        '&j                 Imaginary unit now is "j"                                              *
        '******************************************************************************************
        Try

            ' Mode tokens are consumed before the operand, and the new base or angle mode applies
            ' to everything read after them.
            Do While m.Groups("mode").Success
                If m.Groups("dec").Success Then
                    nDec = Integer.Parse(m.Groups("dec").Value)
                Else
                    Select Case Trim(LCase(m.Value))
                        Case "&rad" : angleMode = AngleModes.radians
                        Case "&deg" : angleMode = AngleModes.degree
                        Case "&grad" : angleMode = AngleModes.gradian
                        Case "&h" : curBase = Base.Hexadecimal : ChangePattern()
                        Case "&d" : curBase = Base.Decimal : ChangePattern()
                        Case "&o" : curBase = Base.Octal : ChangePattern()
                        Case "&b" : curBase = Base.Binary : ChangePattern()
                        Case "&i" : sImg = "i"
                        Case "&j" : sImg = "j"
                    End Select
                End If
                ' Regex.Match(".", "") is an empty match, so the mode token disappears from the
                ' step lines.
                If detail Then mcD(iC) = Regex.Match(".", "")
                Advance()
            Loop

            If m.Value = "(" Then
                Advance()
                LP += 1
                TNum = AddSubs()
                If TNum Is Nothing Then
                    Dim s As String = String.Format(Msg10.Num(5), ErrorAt(iC))
                    Throw New Exception(s)
                End If
                ' A parenthesis never closed is left to Evaluate's LP <> RP check.
                If m.Value <> ")" Then Exit Try
                RP += 1
                Advance()
                ' Right after ")", a number is taken as an exponent, so (2)3 becomes (2)^3 = 8.
                ' The imaginary unit, "(" or a function name gets "*" instead, so (2)(3) is 6.
                If (m.Groups("num").Success OrElse InStr(sImg & "(", m.Value)) OrElse m.Groups("fn").Success Then
                    If m.Groups("num").Success Then
                        InsertOptor("^")
                    Else
                        InsertOptor("*")
                    End If
                End If
            ElseIf m.Groups("num").Success Then
                Dim d As Double
                Dim De As Decimal
                Dim r As Rational
                If curBase = Base.Decimal Then
                    ' NumberStyles.Any with the culture accepts its group and decimal separators
                    ' and an exponent, so "1,234.5" reads as 1234.5 under en-US.
                    If Double.TryParse(m.Value, NumberStyles.Any, CultureInfo, d) Then
                        TNum = New Complex(d)
                    Else
                        Throw New Exception(String.Format(Msg10.Num(5), ErrorAt(iC)))
                    End If
                Else
                    ' Other bases are converted to a Decimal, which becomes the Rational real
                    ' part.
                    If TryParseHexDecOctBinBaseNum(m.Value, De) Then
                        r = New Rational(De)
                        TNum = New Complex(r, New Rational(0R))
                    Else
                        Throw New Exception(String.Format(Msg10.Num(5), ErrorAt(iC)))
                    End If
                End If
                Advance()
                ' A number followed by a variable, the imaginary unit, "(" or a function name gets an
                ' implicit "*": "2x" is 2*x and "3(4)" is 12.
                If m.Groups("vars").Success OrElse InStr(sImg & "(", m.Value) OrElse m.Groups("fn").Success Then
                    InsertOptor("*")
                End If
            ElseIf m.Groups("vars").Success Then
                ' A name equal to the current imaginary unit is i itself, so a variable named by
                ' that letter cannot be read while it is the unit.
                If m.Value = sImg Then
                    TNum = Complex.i
                Else
                    Try
                        ' Item throws for a name missing from the dictionary. Its message is kept,
                        ' and the bracketed position is added.
                        TNum = New Complex(vars.Item(m.Value))
                    Catch ex As Exception
                        Throw New Exception(ex.Message & vbNewLine & ErrorAt(iC))
                    End Try
                    If detail Then DoDetail(iC, iC, TNum)
                End If
                Advance()
                ' A logic operator or factorial after it is read below, as after a number.
                If Not m.Groups("lop").Success Then Exit Try
            ElseIf m.Groups("cnt").Success Then
                If m.Value = "e" Then
                    TNum = New Complex(Math.E)
                ElseIf LCase(m.Value) = "pi" Then
                    TNum = New Complex(Math.PI)
                End If
                If detail Then DoDetail(iC, iC, TNum)
                Advance()
                ' Constants follow the same rule as variables. Here e matches only in lower case,
                ' while pi matches in any case.
                If Not m.Groups("lop").Success Then Exit Try
            ElseIf InStr("-+", m.Value) Then
                ' A run of signs collapses into one: each minus flips sign, so --3 and -+-3 both
                ' read as +3.
                Do While InStr("-+", m.Value)
                    If m.Value = "-" Then sign = -sign
                    Advance()
                Loop
                ' The operand after the signs is read by a fresh call, which is what makes 2*-3
                ' work.
                TNum = Token(1)
                If detail Then DoDetail(iPre, iC - 1, TNum * CDbl(sign))
            ElseIf m.Groups("any").Success Then
                Throw New Exception(String.Format(Msg10.Num(5), ErrorAt(iC)))
            End If
            ' A function applies to the single operand that follows, not to a whole sum. So sin
            ' 2+1 is sin(2)+1, and sin(2+1) needs the parentheses.
            If m.Groups("fn").Success Then
                Dim mf As Match = m
                Advance()
                Dim sign1 As Integer = 1
                ' The argument's own leading sign goes through opChgSgn before the call.
                TNum = Token(sign1)
                If sign1 = -1 Then TNum.opChgSgn()
                TNum = EvalFn(mf.Value, TNum)
                If detail Then DoDetail(iPre, iC - 1, TNum)
            ElseIf m.Groups("lop").Success Then
                ' Postfix factorial of a real, non-negative whole number: 5! is 5·4·3·2 = 120, and
                ' 0! and 1! are both 1.
                If m.Value = "!" Then
                    If TNum Is Nothing OrElse Not TNum.IsReal Then
                        Throw New Exception(String.Format(Msg10.Num(5), ErrorAt(iC)))
                    Else
                        Dim db As Double = TNum.ToDouble
                        If db <> Math.Floor(db) OrElse db < 0 Then
                            Throw New Exception(String.Format(Msg10.Num(5), ErrorAt(iC)))
                        Else
                            ' The loop multiplies db by every whole number from db-1 down to 2.
                            ' For 0, the start value is set to 1 and the loop does not run.
                            Dim idb As Integer = CInt(db - 1)
                            If db = 0 Then db = 1
                            For i As Integer = idb To 2 Step -1
                                db = db * i
                            Next
                            TNum = New Complex(db)
                            If detail Then DoDetail(iPre, iC, TNum)
                            Advance()
                        End If
                    End If
                Else
                    ' Binary logic operators take the operand just read as the left side and the
                    ' next Token as the right side. They therefore bind tighter than * and group
                    ' to the right: 2*3 and 1 is 2*(3 and 1) = 2, and 6 and 3 or 1 is 6 and (3 or
                    ' 1) = 2.
                    Dim s1 As String = LCase(m.Value)
                    Advance()
                    Dim dbT1 As Double
                    ' not is unary: only its right operand is used, so "not 5" needs no left side
                    ' and the left value is not checked.
                    If s1 <> "not" Then
                        If Not TNum.IsReal Then
                            Throw New ArgumentOutOfRangeException
                        Else
                            dbT1 = TNum.pRe.ToDouble
                        End If
                    End If
                    Dim tN2 As Complex
                    Dim dbT2 As Double
                    Dim exp As Integer = 1 'multiplier = 1
                    tN2 = Token(exp)
                    If exp = -1 Then tN2.opChgSgn()
                    If Not tN2.IsReal Then
                        Throw New ArgumentOutOfRangeException
                    End If
                    dbT2 = tN2.pRe.ToDouble
                    Select Case s1
                        ' Operands go through CLng, which rounds to the nearest whole number with
                        ' halves to even, before the bit operations. not 5 gives -6 in two's
                        ' complement.
                        Case "<<" : TNum = New Complex(CDbl(CLng(dbT1) << CInt(dbT2)))
                        Case ">>" : TNum = New Complex(CDbl(CLng(dbT1) >> CInt(dbT2)))
                        Case "nand" : TNum = New Complex(CDbl(Not (CLng(dbT1) And CLng(dbT2))))
                        Case "and" : TNum = New Complex(CDbl(CLng(dbT1) And CLng(dbT2)))
                        ' mod and % use the Double remainder, so fractions survive: 7.5 mod 2 is
                        ' 1.5, and the result takes the sign of the left operand.
                        Case "mod", "%" : TNum = New Complex(CDbl(dbT1 Mod dbT2))
                        Case "nor" : TNum = New Complex(CDbl(Not (CLng(dbT1) Or CLng(dbT2))))
                        Case "xor" : TNum = New Complex(CDbl(CLng(dbT1) Xor CLng(dbT2)))
                        Case "not" : TNum = New Complex(CDbl(Not CLng(dbT2)))
                        Case "or" : TNum = New Complex(CDbl(CLng(dbT1) Or CLng(dbT2)))
                    End Select
                    If detail Then DoDetail(iPre, iC - 1, TNum)
                End If
            End If
            ' A missing operand is reported here unless the input has already reached the
            ' sentinel.
            If TNum Is Nothing AndAlso m.Value <> ChrW(27) Then
                Dim s As String = String.Format(Msg10.Num(5), ErrorAt(iC))
                Throw New Exception(s)
            End If
        Catch ex As Exception
            Throw ex
        End Try

        ' Mode switches written after an operand are applied too, before Pow or MultDiv look at
        ' the next operator.
        Do While m.Groups("mode").Success
            If m.Groups("dec").Success Then
                nDec = Integer.Parse(m.Groups("dec").Value)
            Else
                Select Case Trim(LCase(m.Value))
                    Case "&rad" : angleMode = AngleModes.radians
                    Case "&deg" : angleMode = AngleModes.degree
                    Case "&grad" : angleMode = AngleModes.gradian
                    Case "&h" : curBase = Base.Hexadecimal : ChangePattern()
                    Case "&d" : curBase = Base.Decimal : ChangePattern()
                    Case "&o" : curBase = Base.Octal : ChangePattern()
                    Case "&b" : curBase = Base.Binary : ChangePattern()
                    Case "&i" : sImg = "i"
                    Case "&j" : sImg = "j"
                End Select
            End If
            If detail Then mcD(iC) = Regex.Match(".", "")
            Advance()
        Loop

        Return TNum
    End Function
    ''' <summary>
    ''' After a base switch, rebuilds the patterns and re-tokenizes the rest of the expression from
    ''' the mode token onward, so the digits after &amp;h are read as hex. The tail is rebuilt from
    ''' the token texts joined end to end.
    ''' </summary>
    Private Sub ChangePattern()
        Dim s As String
        Dim iP As Integer
        Try
            Initialize()
            ' iP marks where the new tokens replace the old tail of mc. Tokens before it keep
            ' their meaning.
            s = "" : iP = iC
            For i As Integer = iC To mc.Count - 1
                s &= mc(i).Value
            Next
            If Len(s) = 0 Then Exit Sub
            mc1 = Regex.Matches(s, ReTot.ToString)
            ' ReDim Preserve makes mc end exactly at the new tail, whose last token is again the
            ' sentinel.
            ReDim Preserve mc(iP + mc1.Count - 1)
            mc1.CopyTo(mc, iP)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the expression text from the tokens with the token at iErr set off in brackets, as
    ''' in 2+ [ $ ] 3. The final sentinel is left out unless it is the token in error.
    ''' </summary>
    Private Function ErrorAt(ByVal iErr As Integer) As String
        Dim s As String = ""
        Dim i As Integer
        Try
            For i = 0 To iErr - 1
                s &= mc(i).ToString
            Next
            s = s & " [ " & mc(i).ToString & " ] "
            For i = i + 1 To mc.Count - 2
                s &= mc(i).ToString
            Next
        Catch
        End Try

        ErrorAt = s

    End Function

    Public Shared Function EvalFn(ByVal fn As String, ByVal cjoA As Complex) As Complex
        Dim RA As Complex
        Dim Negative As Boolean
        Try

            fn = LCase(fn)

            Negative = False
            ' Only a trig function's argument is scaled to radians before dispatch: 90 in degree
            ' mode and 100 in gradian mode both become π/2. An inverse's result is scaled back.
            Dim angle As Complex = Complex.One
            If angleMode = AngleModes.degree Then
                angle = New Complex(degree2Radians)
            ElseIf angleMode = AngleModes.gradian Then
                angle = New Complex(centesimal2Rad)
            End If
            If Regex.IsMatch(fn, "^(sin|cos|tan|cot|sec|csc)$") Then cjoA *= angle
            Select Case Len(fn)
                Case 6
                    Select Case fn
                        ' Logarithms in base 2 and 10 come from the natural log by change of base:
                        ' ln 8 / ln 2 = 3.
                        Case "logtwo" : RA = Complex.opLn(cjoA) / Math.Log(2)
                        Case "logten" : RA = Complex.opLn(cjoA) / Math.Log(10)
                    End Select
                Case 5
                    Select Case fn
                        Case "acosh" : RA = Complex.opACosH(cjoA)
                        Case "acoth" : RA = Complex.opACotH(cjoA)
                        Case "acsch" : RA = Complex.opACscH(cjoA)
                        Case "asech" : RA = Complex.opASecH(cjoA)
                        Case "asinh" : RA = Complex.opASinH(cjoA)
                        Case "atanh" : RA = Complex.opAtanH(cjoA)

                        ' floor, round and sign use only the real part. A nonzero imaginary part
                        ' raises the out-of-range error after the switch. Math.Round rounds halves
                        ' to even, so round 2.5 is 2.
                        Case "floor" : RA = New Complex(Math.Floor(cjoA.pRe.ToDouble)) : If Not cjoA.pIm.IsZero Then Negative = True
                        Case "round" : RA = New Complex(Math.Round(cjoA.pRe.ToDouble)) : If Not cjoA.pIm.IsZero Then Negative = True
                    End Select
                Case 4
                    Select Case fn
                        Case "coth" : RA = Complex.opCotH(cjoA)
                        Case "csch" : RA = Complex.opCscH(cjoA)
                        Case "sech" : RA = Complex.opSecH(cjoA)

                        Case "acos" : RA = Complex.opACos(cjoA)
                        ' acot and acsc use the reciprocal identities acot z = atan(1/z) and acsc
                        ' z = asin(1/z).
                        Case "acot" : RA = Complex.opAtan(Complex.One / cjoA)
                        Case "acsc" : RA = Complex.opASin(Complex.One / cjoA)
                        Case "asec" : RA = Complex.opASec(cjoA)
                        Case "asin" : RA = Complex.opASin(cjoA)
                        Case "atan" : RA = Complex.opAtan(cjoA)

                        Case "conj" : RA = Complex.opConjugate(cjoA)
                        Case "cosh" : RA = Complex.opCosH(cjoA)
                        Case "norm" : RA = New Complex(cjoA.opNorm, 0R)
                        Case "sign" : RA = New Complex(CDbl(Math.Sign(cjoA.pRe.ToDouble))) : If Not cjoA.pIm.IsZero Then Negative = True
                        Case "sinh" : RA = Complex.opSinH(cjoA)
                        Case "sqrt" : RA = cjoA ^ Complex.OneHalf
                        Case "tanh" : RA = Complex.optanh(cjoA)
                    End Select
                Case 3
                    Select Case fn
                        Case "abs" : RA = cjoA.opAbs
                        Case "arg" : RA = Complex.opArg(cjoA)
                        Case "cos" : RA = Complex.opCos(cjoA)
                        Case "cot" : RA = Complex.opCot(cjoA)
                        Case "csc" : RA = Complex.opCsc(cjoA)
                        Case "exp" : RA = Complex.opExp(cjoA)
                        Case "log" : RA = Complex.opLn(cjoA)
                        Case "mod" : RA = New Complex(cjoA.opModulo, 0R)
                        Case "sec" : RA = Complex.opSec(cjoA)
                        Case "sin" : RA = Complex.opSin(cjoA)
                        Case "sqr" : RA = cjoA ^ Complex.OneHalf
                        Case "tan" : RA = Complex.optan(cjoA)
                    End Select
                Case 2
                    Select Case fn

                        Case "ln" : RA = Complex.opLn(cjoA)
                        Case "im" : RA = New Complex(New Rational(0R), cjoA.pIm)
                        Case "re" : RA = New Complex(cjoA.pRe, New Rational(0R))
                    End Select
            End Select
            ' Inverse trig results go back to the current angle unit: asin 1 in degree mode gives
            ' (π/2)/(π/180) = 90.
            If Regex.IsMatch(fn, "^a(sin|cos|tan|cot|sec|csc)$") Then RA /= angle
            If Negative Then Throw New ArgumentOutOfRangeException
        Catch ex As Exception
            ' Every error leaves as a plain Exception carrying only the original message.
            Throw New Exception(ex.Message)
        End Try

        Return RA
    End Function

    ''' <summary>
    ''' Records one step: the tokens iPre to iPost of mcD are shown in brackets, once as written and
    ''' once as the formatted result. The result is written into mcD(iPre) and the rest of the span
    ''' is blanked, so later steps show computed values. For 2+3*4 the lines are 2+ [ 3*4 ] and 2+ [
    ''' 12 ], then [ 2+12 ] and [ 14 ], with numbers as ToStringComplex formats them.
    ''' </summary>
    Private Sub DoDetail(ByVal iPre As Integer, ByVal iPost As Integer, ByVal result As Complex, Optional sAdd As String = "")
        Dim s As String 'Result to string
        Dim pre As String 'IPre to last
        Dim Post As String 'first to iPost
        Dim postPar As String 'iPar to last
        Dim t As String 'String manager
        Dim preS As String

        Try
            s = result.ToStringComplex(decimals, Imaginary, CultureInfo)

            pre = String.Empty
            For I As Integer = 0 To iPre - 1
                pre &= mcD(I).Value
            Next
            Post = String.Empty
            For i As Integer = iPre To iPost
                Post &= mcD(i).Value
                ' Regex.Match("", ".") fails on empty input, so its Value is empty and the token
                ' vanishes from the text.
                mcD(i) = Regex.Match("", ".")
            Next
            mcD(iPre) = Regex.Match(s, ".*")
            postPar = String.Empty
            ' Stops before the last entry, which is the sentinel.
            For i As Integer = iPost + 1 To mcD.Length - 2
                postPar &= mcD(i).Value
            Next
            preS = pre & " [ " & Post & " ] " & postPar
            t = pre & " [ " & s & " ] " & postPar
            ' Nothing is recorded when the result reads the same as the bracketed text, as for a
            ' lone number.
            If preS = t Then Exit Sub
            If sAdd.Length <> 0 Then

                Dim vTmp() As String = Split(sAdd, vbNewLine)
                For ix As Integer = 0 To vTmp.Length - 1
                    ' Each line of sAdd is put in place of the bracketed part of the before line.
                    vTmp(ix) = Regex.Replace(preS, "\[[^\]]+\]", "[" & vTmp(ix) & "]")

                Next
                ' A last intermediate line equal to the after line, ignoring spaces, is dropped so
                ' that it does not appear twice.
                If Replace(vTmp(vTmp.Length - 1), " ", "") = Replace(t, " ", "") Then ReDim Preserve vTmp(vTmp.Length - 2)
                lstPre.Add(Join(vTmp, vbNewLine))
                lstPost.Add(t)
            Else
                lstPre.Add(preS)
                lstPost.Add(t)
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Writes the recorded steps as pairs, the before line followed by the after line, each ending
    ''' in a newline.
    ''' </summary>
    Public Function GetDetail() As String
        Dim fullDetail As StringBuilder = New StringBuilder
        Try
            For i As Integer = 0 To lstPre.Count - 1
                fullDetail.Append(lstPre(i) & vbNewLine)
                fullDetail.Append(lstPost(i) & vbNewLine)
            Next
        Catch ex As Exception
            Throw ex
        End Try
        Return fullDetail.ToString
    End Function

    ''' <summary>
    ''' Parse the string as a base 16/10/8/2 number and sets the result to the dec number.
    ''' </summary>
    ''' <param name = "str">The number to be parsed</param>
    ''' <param name = "result">The resulting number</param>
    ''' <returns>If the number could be parsed or not</returns>
    Private Function TryParseHexDecOctBinBaseNum(str As String, ByRef result As Decimal) As Boolean
        ' Builds the integer part by Horner's rule, left = left*radix + digit, and the fraction as
        ' the sum of digit/radix^k. For hex 1F.8 that gives 1*16+15 = 31 plus 8/16, so 31.5.
        Dim left As Long = 0      'Integer part
        Dim right As Double = 0   'Decimal part
        Dim invalidChars = "" 'Used in the regex
        Dim radix As Long = 10  'The Radix
        Dim start As Long 'Point after the radix point (The starting position to add the decimals)
        Dim ret As Boolean = False
        Dim signoDecimal As String = "." 'the number pattern of these bases knows only the dot
        Try
            'nead global var curBase
            Select Case curBase
                Case Base.Hexadecimal : invalidChars = "[^.0-9abcdef]" : radix = 16
                Case Base.Decimal : invalidChars = "[^.0-9]" : radix = 10
                Case Base.Octal : invalidChars = "[^.0-7]" : radix = 8
                Case Base.Binary : invalidChars = "[^.01]" : radix = 2
            End Select

            'Remove Prefix
            str = IIf(str(0) = "&", Mid(str, 3), str)
            'Test for invalid chars
            If Regex.IsMatch(str, "(?i)" & invalidChars & "(?-i)") Then
                Return False
            End If
            'Find separator
            start = InStr(str, signoDecimal)
            ' Without a dot, start is the length, so every character is an integer digit. With
            ' one, start becomes the dot's 0-based index, and a second dot rejects the string.
            If start = 0 Then
                start = Len(str)
            Else
                If start < Len(str) Then
                    'test Second .
                    If InStr(CInt(start + 1), str, ".") Then
                        Return False
                    End If
                End If
                start = start - 1

            End If
            Dim c As Long = 0
            For i As Long = 0 To Len(str) - 1
                If i <> start Then
                    If Not Long.TryParse(str(i), c) Then
                        ' Letters map through their character code after upper-casing: A is 65 -
                        ' 55 = 10 and F is 15.
                        c = Asc(UCase(str(i))) - 55
                    End If

                End If
                If i < start Then


                    left = left * radix + c
                ElseIf i > start Then

                    right = right + c / radix ^ (i - start)
                End If
            Next
            result = CDec(left) + CDec(right)

            ret = True

        Catch
            Throw
        End Try
        Return ret
    End Function


End Class
