' Evaluates an arithmetic expression typed by a user and returns a Decimal. Calculate first
' normalises the text and returns plain numbers at once after clamping them. Otherwise it appends
' ".0" to integer divisors and checks characters and names against a whitelist built once from
' System.Math. It then rewrites those names as "Math.Name" and compiles the text as the single
' return statement of a Calculation delegate, which it invokes. Result and Error keep the outcome
' of the latest call, and every failure leaves Result at 0 with a message in Error.
Imports System.CodeDom
Imports System.Text.RegularExpressions
Imports System.Reflection

Namespace Core
    Public Class MathsExpressionParser

        Public Delegate Function Calculation() As Decimal

        Private _result As Decimal = 0
        Private _error As String = ""
        ''' <summary>
        ''' Maps each upper-cased System.Math member name to its exact spelling, e.g. "SQRT" to
        ''' "Sqrt". Overloads share a name and so collapse to one entry, and the shared constructor
        ''' fills the map before any Calculate call reads it.
        ''' </summary>
        Private Shared ReadOnly _mathMembersMap As New Hashtable()

        Shared Sub New()
            MathsExpressionParser.GetMathMemberNames()
        End Sub

        Private Shared Sub GetMathMemberNames()

            Try
                For Each member As MemberInfo In GetType(Math).GetMembers()
                    _mathMembersMap(member.Name.ToUpper()) = member.Name
                Next
            Catch ex As System.Exception
                Console.WriteLine("Error:  An exception occurred while executing the script", ex)
            End Try

        End Sub

        Public ReadOnly Property Result() As Decimal
            Get
                Return Me._result
            End Get
        End Property

        Public ReadOnly Property [Error]() As String
            Get
                Return Me._error
            End Get
        End Property

        Public Function Calculate(ByVal Expression As String) As Decimal

            Me._result = 0
            Me._error = ""

            ' Null, empty and all-blank input also become "0", so an empty field evaluates to 0
            ' with no error.
            If String.IsNullOrWhiteSpace(Expression) _
                OrElse Expression.Trim() = "-" Then ' Zero out the string when solely a minus.
                Expression = "0"
            End If

            ' Fix for an ending decimal place.  We assume the user will eventually complete the amount when
            ' they enter a number followed by a decimal place.
            If Expression.Trim().EndsWith(System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator) Then
                ' "12." becomes "12.0", using the current culture's separator, so under a comma
                ' culture "12," becomes "12,0"; the check below likewise turns ".5" into "0.5".
                Expression = Expression & "0"
            End If


            If Expression.Trim().StartsWith(System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator) Then
                Expression = "0" & Expression
            End If

            'If simple numeric value then no need to parse and process it
            If Decimal.TryParse(Expression, Globalization.NumberStyles.Number, Nothing, Me._result) Then
                'Check bounds
                If Me._result < -922337203685477D Then Me._result = -922337203685477D
                ' Only plain numbers are clamped to ±922337203685477, e.g. "1000000000000000"
                ' returns 922337203685477; computed results further down are not clamped.
                If Me._result > 922337203685477D Then Me._result = 922337203685477D
                Return Me._result
            End If

            ' Prevent "divide by zero" errors (from latest bug report on entry fields)
            Dim nIndex As Integer = 0
            ' Walks the digits after each '/'. For "10/4+1" the run "4" ends at '+', giving
            ' "10/4$D$+1" and finally "10/4.0+1". A '.' in the run ("1/2.5") leaves it unchanged,
            ' and a non-digit straight after the slash ("1/ 2", "1/(2)") inserts nothing because
            ' nIndex2 still equals nIndex.
            While Expression.IndexOf("/", nIndex) <> -1
                nIndex = Expression.IndexOf("/", nIndex) + 1
                For nIndex2 As Integer = nIndex To Expression.Length
                    If nIndex2 <> Expression.Length AndAlso Expression.Substring(nIndex2, 1) = "."c Then Exit For 'Decimal place is not zero
                    If nIndex2 = Expression.Length OrElse Not IsNumeric(Expression.Substring(nIndex2, 1)) Then
                        If nIndex2 > nIndex Then Expression = Expression.Insert(nIndex2, "$D$")
                        Exit For
                    End If
                Next nIndex2
            End While
            Expression = Expression.Replace("$D$", ".0")

            If Not IsArithmeticExpression(Expression) Then
                Me._error = String.Format("Expression Error:{0}{1}", vbCrLf, "The expression contains unsupported characters or names.")
                Me._result = 0
                Return Me._result
            End If

            ' Must run after validation, because the word "Math" it inserts is not itself in the
            ' name map and would fail the name check.
            Expression = RefineEvaluationString(Expression)

            Try
                Dim returnStatement As CodeMethodReturnStatement = New CodeMethodReturnStatement()
                ' The text goes in verbatim as a snippet compiled with the VB provider, so "Mod",
                ' "\" and "^" keep their VB meanings.
                returnStatement.Expression = New CodeSnippetExpression(Expression)
                Dim runtimeCalculation As MathsExpressionParser.Calculation = DirectCast(DynamicCodeDomType.CompileDelegate(GetType(MathsExpressionParser.Calculation), New CodeStatement() {returnStatement}, DynamicAssembly.ProviderType.VB), MathsExpressionParser.Calculation)

                Me._result = runtimeCalculation()
                Me._error = ""

            Catch cf As CompilationFailure

                Me._error = String.Format("Expression Error:{0}{1}", vbCrLf, cf.ErrorMessages())
                Me._result = 0

            Catch ex As System.Exception

                Me._error = ex.Message
                Me._result = 0

            End Try

            Return Me._result

        End Function

        ''' <summary>
        ''' Uses two passes. The first allows only ASCII letters and digits, space, tab, the listed
        ''' operators and brackets, and the current culture's decimal and group separators, so "2#3"
        ''' fails. The second requires every run of letters and underscores to be "MOD" or a Math
        ''' member name in any case, so "sqrt(16) mod 3" passes and "Console" fails.
        ''' </summary>
        Private Shared Function IsArithmeticExpression(ByVal expression As String) As Boolean
            Dim numberFormat As Globalization.NumberFormatInfo = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat
            Dim separators As String = numberFormat.NumberDecimalSeparator & numberFormat.NumberGroupSeparator
            Const symbols As String = " " & vbTab & ".,+-*/\^()_"

            For Each c As Char In expression
                Dim isAsciiLetterOrDigit As Boolean = (c >= "0"c AndAlso c <= "9"c) OrElse (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c)
                If Not isAsciiLetterOrDigit AndAlso symbols.IndexOf(c) = -1 AndAlso separators.IndexOf(c) = -1 Then
                    Return False
                End If
            Next

            For Each match As Match In Regex.Matches(expression, "[a-zA-Z_]+")
                Dim name As String = match.Value.ToUpper()
                If name <> "MOD" AndAlso Not _mathMembersMap.ContainsKey(name) Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Replaces each whole-word member name with "Math." plus its exact spelling, e.g.
        ''' "sqrt(16)+pi" becomes "Math.Sqrt(16)+Math.PI". Matches come from the original text, and
        ''' the "Math." lookbehind stops a later spelling such as "Sqrt" from prefixing an already
        ''' replaced "sqrt" again.
        ''' </summary>
        Private Function RefineEvaluationString(ByVal Expression As String) As String
            Dim regex As Regex = New Regex("[a-zA-Z_]+")  'Extract members from string

            Dim validatedMembers As New ArrayList()
            Dim matches As MatchCollection = regex.Matches(Expression)

            For Each match As Match In matches

                ' Nothing for names outside the map, such as "Mod", which are left in place for VB
                ' to read as operators.
                Dim member As String = CStr(_mathMembersMap(match.Value.ToUpper()))

                If (Not validatedMembers.Contains(match.Value)) AndAlso (Not member Is Nothing) Then
                    Expression = System.Text.RegularExpressions.Regex.Replace(Expression, "(?<![a-zA-Z_])(?<!Math\.)" & System.Text.RegularExpressions.Regex.Escape(match.Value) & "(?![a-zA-Z_])", "Math." & member)
                End If

                validatedMembers.Add(match.Value)
            Next

            Return Expression
        End Function

    End Class
End Namespace
