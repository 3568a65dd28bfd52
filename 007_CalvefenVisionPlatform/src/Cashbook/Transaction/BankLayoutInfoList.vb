Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.DynamicCodeDom
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common

Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports Calvefen.Vision.Platform.Cashbook.Transaction
Imports Calvefen.Vision.Platform.Cashbook.Reference

Namespace Cashbook.Transaction

    ''' <summary>
    ''' Loads the read-only layout entries for one bank layout and one section (header, line or
    ''' footer) through a stored procedure, then turns them into a generated method that returns
    ''' String.Format applied to a composite format string. GetList fetches through the data portal,
    ''' and DataPortal_Fetch records the section in _format. BuildFormatter must then run before
    ''' GetHeaderText or GetLineText is read, because it creates the dynamic type those properties
    ''' take their delegate from. Test shows the intended sequence: three lists built into one
    ''' shared DynamicAssembly, which is then compiled.
    ''' </summary>
    <Serializable()> _
    Friend NotInheritable Class BankLayoutInfoList
        Inherits CalvefenReadOnlyListBase(Of BankLayoutInfoList, BankLayoutInfo)

#Region " Enumerations "

        ''' <summary>
        ''' The enum name becomes the generated class name, for example "DynamicClassFooter". Its
        ''' first letter is the section code sent to the stored procedure.
        ''' </summary>
        Friend Enum FormatType
            Header = 0
            Line = 1
            Footer = 2
        End Enum

#End Region

#Region " Delegates "

        ''' <summary>
        ''' Header and footer formatters take only the transfer data. Line formatters also receive
        ''' the current line. BuildFormatter picks FormatLine only for the Line section.
        ''' </summary>
        Public Delegate Function FormatHeader(ByVal data As BankTransferData) As String
        Public Delegate Function FormatLine(ByVal data As BankTransferData, ByVal line As BankTransferDataLine) As String

#End Region

#Region " Attributes "

        ''' <summary>
        ''' Set during the fetch. It decides the class name, the delegate signature, whether [Field]
        ''' references may resolve to line properties, and whether a trailing end-of-line is
        ''' written.
        ''' </summary>
        Private _format As FormatType

        Private _dynamicDelegate As DynamicCodeDomType = Nothing
        Private _getHeaderText As FormatHeader = Nothing
        Private _getLineText As FormatLine = Nothing

#End Region

#Region " Properties "

        ''' <summary>
        ''' Resolves the generated "Invoke" method once and caches it. Footer lists use this
        ''' property too, since they share the header signature.
        ''' </summary>
        Public ReadOnly Property GetHeaderText() As FormatHeader
            Get
                If _getHeaderText Is Nothing Then
                    _getHeaderText = DirectCast(_dynamicDelegate.GetDelegate(GetType(FormatHeader), "Invoke"), FormatHeader)
                End If
                Return _getHeaderText
            End Get
        End Property

        Public ReadOnly Property GetLineText() As FormatLine
            Get
                If _getLineText Is Nothing Then
                    _getLineText = DirectCast(_dynamicDelegate.GetDelegate(GetType(FormatLine), "Invoke"), FormatLine)
                End If
                Return _getLineText
            End Get
        End Property

        ''' <summary>
        ''' The non-greedy group makes "[A][B]" match A first instead of "A][B".
        ''' </summary>
        Private Shared referencePattern As New Regex("\[(.*?)\]", RegexOptions.IgnoreCase)

#End Region

#Region " Methods "

#Region " Create "

        ''' <summary>
        ''' Emits one method whose only statement is "Return String.Format(formatString, arg1, arg2,
        ''' ...)". Literal entries go straight into the format string, and field entries become
        ''' numbered placeholders backed by generated expressions.
        ''' </summary>
        Friend Sub BuildFormatter(ByVal dynamicAssembly As DynamicAssembly)

            Dim sb As New System.Text.StringBuilder()
            ' The invoker already holds this object as its first argument, so its Value can be
            ' filled in at the end, once the whole format string is known.
            Dim expression As New CodePrimitiveExpression

            Dim quote As String = Nothing
            Dim separator As String = Nothing
            Dim endOfLine As String = Nothing

            Dim lastLevel As Integer = 1

            _dynamicDelegate = New DynamicCodeDomType("DynamicNamespace", String.Format("DynamicClass{0}", _format))

            dynamicAssembly.Add(_dynamicDelegate)

            _dynamicDelegate.AddAssemblyReferences()
            _dynamicDelegate.AddImport("System")

            Dim method As CodeMemberMethod = DynamicCodeDomType.CreateMethod(If(_format = FormatType.Line, GetType(FormatLine), GetType(FormatHeader)), "Invoke")
            _dynamicDelegate.TypeDeclaration.Members.Add(method)

            ' Parameter 0 is the format string, so the argument added for a field gets index n and
            ' placeholder {n-1}.
            Dim invoker As New CodeMethodInvokeExpression
            invoker.Method = New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(String)), "Format")
            invoker.Parameters.Add(expression)

            ' Indexed by simple name. Two public shared BankLayoutHelper methods with the same
            ' name would make Dictionary.Add throw.
            Dim helperMethods As New Dictionary(Of String, CodeMethodReferenceExpression)
            For Each methodInfo As MethodInfo In GetType(BankLayoutHelper).GetMethods(BindingFlags.Static Or BindingFlags.Public)
                helperMethods.Add(methodInfo.Name, New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(BankLayoutHelper)), methodInfo.Name))
            Next

            Dim isFirst As Boolean = True

            ' Level acts as the output row and Order as the position within it. For example,
            ' entries (1,1), (1,2), (2,1) produce "A,B" then an end-of-line, then "C".
            For Each info As BankLayoutInfo In Me.OrderBy(Function(obj) obj.Level).ThenBy(Function(obj) obj.Order)

                ' Line ending, quote and separator come from the first entry in sorted order, and
                ' later entries' settings are ignored.
                If endOfLine Is Nothing Then
                    Select Case info.EndOfLine
                        Case EndOfLineCharacter.CarriageReturnAndLineFeed : endOfLine = ControlChars.CrLf
                        Case EndOfLineCharacter.CarriageReturnOnly : endOfLine = ControlChars.Cr
                        Case EndOfLineCharacter.LineFeedOnly : endOfLine = ControlChars.Lf
                        Case EndOfLineCharacter.Semicolon : endOfLine = ";"
                        Case Else : endOfLine = ""
                    End Select
                    Select Case info.ValueSeparator
                        Case BankValueSeparator.CommaAndDoubleQuotes, BankValueSeparator.TabAndDoubleQuotes : quote = """"
                        Case BankValueSeparator.CommaAndQuotes, BankValueSeparator.TabAndQuotes : quote = "'"
                        Case Else : quote = ""
                    End Select
                    Select Case info.ValueSeparator
                        Case BankValueSeparator.CommaOnly, BankValueSeparator.CommaAndDoubleQuotes, BankValueSeparator.CommaAndQuotes : separator = ","
                        Case BankValueSeparator.TabOnly, BankValueSeparator.TabAndDoubleQuotes, BankValueSeparator.TabAndQuotes : separator = ControlChars.Tab
                        Case Else : separator = ""
                    End Select

                End If

                ' No delimiter is written before the very first entry. A change of level writes
                ' the line ending, and the same level writes the separator.
                If isFirst Then
                    isFirst = False
                ElseIf info.Level <> lastLevel Then
                    sb.Append(endOfLine)
                Else
                    sb.Append(separator)
                End If

                lastLevel = info.Level

                Dim value As String = info.Value
                If value Is Nothing Then
                    value = ""
                End If
                Dim hasFields As Boolean = False

                ' Each pass rewrites one [Name] token into source text. Replace changes every
                ' occurrence of that token and drops the brackets, so the next Match finds the
                ' next unresolved token. For example, "[Amount]" becomes "data.Amount" when
                ' BankTransferData has a public Amount property.
                Do
                    Dim match As Match = referencePattern.Match(value)
                    If Not match.Success Then
                        Exit Do
                    End If

                    Dim fieldName As String = match.Groups(1).Value
                    ' Data properties win over line properties of the same name. GetProperty
                    ' without IgnoreCase makes the name match case-sensitive, and an unknown name
                    ' throws ArgumentException.
                    If GetType(BankTransferData).GetProperty(fieldName, BindingFlags.Instance Or BindingFlags.Public) IsNot Nothing Then
                        value = value.Replace(match.Value, String.Format("data.{0}", fieldName))
                    ElseIf _format = FormatType.Line AndAlso GetType(BankTransferDataLine).GetProperty(fieldName, BindingFlags.Instance Or BindingFlags.Public) IsNot Nothing Then
                        value = value.Replace(match.Value, String.Format("line.{0}", fieldName))
                    Else
                        Throw New ArgumentException(String.Format("Field {0} was not found", fieldName))
                    End If

                    hasFields = True
                Loop

                sb.Append(quote)

                If hasFields Then

                    ' The rewritten text is inserted as raw source code. "ND" routes through
                    ' FormatND. Any other format string wraps the value in
                    ' String.Format("{0:fmt}"), so "N2" gives "{0:N2}". With only a length, "{0}"
                    ' converts the value to a string before Align.
                    Dim invokeExpression As CodeExpression = New CodeSnippetExpression(value)
                    If info.FormatString = "ND" Then
                        invokeExpression = New CodeMethodInvokeExpression(helperMethods("FormatND"), invokeExpression)
                    ElseIf Not String.IsNullOrWhiteSpace(info.FormatString) Then
                        invokeExpression = New CodeMethodInvokeExpression(invoker.Method, New CodePrimitiveExpression("{0:" & info.FormatString & "}"), invokeExpression)
                    ElseIf info.Length <> 0 Then
                        invokeExpression = New CodeMethodInvokeExpression(invoker.Method, New CodePrimitiveExpression("{0}"), invokeExpression)
                    End If

                    ' The alignment is emitted as a reference to the BankAlignment member named by
                    ' info.Alignment. The fixed length is emitted as a literal.
                    If info.Length <> 0 Then
                        invokeExpression = New CodeMethodInvokeExpression(helperMethods("Align"), invokeExpression, _
                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(GetType(BankAlignment).FullName), info.Alignment.ToString), _
                            New CodePrimitiveExpression(info.Length))
                    End If

                    ' The first field gets index 1 and therefore the placeholder "{0}".
                    Dim idx As Integer = invoker.Parameters.Add(invokeExpression)
                    sb.Append("{"c).Append(idx - 1).Append("}"c)

                Else

                    ' Literal text is padded or cut at build time. The call is skipped when no
                    ' length is set or the text already has that length.
                    If info.Length <> 0 And info.Length <> value.Length Then
                        value = BankLayoutHelper.Align(value, info.Alignment, info.Length)
                    End If

                    sb.Append(value)

                End If

                sb.Append(quote)

            Next

            ' Header and line output always ends with the line ending, so consecutive lines stay
            ' separated. The footer is left open.
            If _format <> FormatType.Footer Then
                sb.Append(endOfLine)
            End If

            expression.Value = sb.ToString()

            Dim returnStatement As New CodeMethodReturnStatement(invoker)
            method.Statements.Add(returnStatement)

        End Sub

#End Region

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Private so instances come only from GetList through the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Data Access "

#Region " Criteria "

        ''' <summary>
        ''' Carries the layout id and section to DataPortal_Fetch.
        ''' </summary>
        Private Class BankLayoutCriteria
            Inherits Csla.CriteriaBase

#Region " Attributes "

            Private _id As Integer
            Private _format As FormatType

#End Region

#Region " Properties "

            Public ReadOnly Property Id() As Integer
                Get
                    Return _id
                End Get
            End Property

            Public ReadOnly Property Format() As FormatType
                Get
                    Return _format
                End Get
            End Property

#End Region

#Region " Constructors "

            Public Sub New(ByVal id As Integer, ByVal format As FormatType)
                _id = id
                _format = format
            End Sub

#End Region

        End Class

#End Region

#Region " Data Implementation "

        Public Shared Function GetList(ByVal BankLayoutId As Integer, ByVal Format As BankLayoutInfoList.FormatType) As BankLayoutInfoList

            Return Csla.DataPortal.Fetch(Of BankLayoutInfoList)(New BankLayoutCriteria(BankLayoutId, Format))

        End Function

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As BankLayoutCriteria)

            ' The list is unlocked and change events are muted while loading, then restored after
            ' the reader is drained.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            _format = criteria.Format

            Using openConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = openConnection.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cb].[getBankLayoutFormat]"

                    cmd.Parameters.AddWithValue("@BankLayoutId", criteria.Id)
                    ' Sends only the first letter of the enum name: 'H', 'L' or 'F'.
                    cmd.Parameters.AddWithValue("@FormatType", criteria.Format.ToString()(0))

                    Using reader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While reader.Read
                            Me.Add(BankLayoutInfo.GetObject(reader))
                        Loop
                    End Using

                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

        ''' <summary>
        ''' Builds all three sections of every layout into one assembly per layout and compiles it.
        ''' Any failure surfaces through CompileOrThrow or through BuildFormatter's
        ''' ArgumentException.
        ''' </summary>
        Friend Shared Sub Test()

            For Each info As BankLayoutLookupInfo In BankLayoutLookupInfoList.GetList()
                Dim l1 As BankLayoutInfoList = GetList(info.Id, FormatType.Header)
                Dim l2 As BankLayoutInfoList = GetList(info.Id, FormatType.Line)
                Dim l3 As BankLayoutInfoList = GetList(info.Id, FormatType.Footer)
                Dim x As New DynamicAssembly()
                l1.BuildFormatter(x)
                l2.BuildFormatter(x)
                l3.BuildFormatter(x)
                x.CompileOrThrow()
            Next

        End Sub

#End Region

    End Class

End Namespace
