' Keeps the automatic numbering settings for one transaction type, stored in
' [cm].[AutomaticTransactionNumber], and builds numbers from them. GetTransactionAutoNumber loads
' a settings row and also records the table and column where that type's numbers are kept.
' CheckUniqueNumber uses these to find the highest stored number that fits the current prefix and
' padding, and rejects a NextNumber that is not above it. Child_Update saves the settings through
' a stored procedure. GetNext goes through the nested GenerateNumberCommand, which gets the next
' number from a stored procedure and joins the date-formatted prefix, zero padding and digits into
' the final text.
Imports System.Text.RegularExpressions
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation

Namespace Common

    ''' <summary>
    ''' Editable child object; its properties use CSLA registered properties, so validation and
    ''' dirty tracking apply to edits.
    ''' </summary>
    <Serializable()> _
    Public Class TransactionAutoNumber
        Inherits BusinessBase(Of TransactionAutoNumber)

#Region " Properties "

        Private Shared ReadOnly _TypeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Type)
        Public ReadOnly Property Type() As String
            Get
                Return GetProperty(Of String)(_TypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set only in Child_Fetch from the factory arguments and never saved; they give the table
        ''' and column that CheckUniqueNumber scans.
        ''' </summary>
        Private _tableName As String = String.Empty
        Private _FieldName As String = String.Empty

        Private Shared ReadOnly _NextNumberProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.NextNumber)
        <Range(0, Int32.MaxValue - 1)> _
        Public Property NextNumber() As Integer
            Get
                Return GetProperty(Of Integer)(_NextNumberProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(Of Integer)(_NextNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PrefixProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Prefix)
        ''' <summary>
        ''' The prefix either has no braces at all, or has a brace group made only of y, d, M, _ and
        ''' -. Each group is applied as a date format to the server date when a number is generated.
        ''' </summary>
        <RegularExpression("^[^{}]+$|.*\{{1}[ydM_-]+\}{1}.*")> _
        Public Property Prefix() As String
            Get
                Return GetProperty(Of String)(_PrefixProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(Of String)(_PrefixProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PaddingProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Padding)
        ''' <summary>
        ''' Padding is the total width of the numeric part, and a number that already has that many
        ''' digits or more gets no zeros.
        ''' </summary>
        <Range(0, 10)> _
        Public Property Padding() As Integer
            Get
                Return GetProperty(Of Integer)(_PaddingProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(Of Integer)(_PaddingProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active() As Boolean
            Get
                Return GetProperty(Of Boolean)(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(Of Boolean)(_ActiveProperty, value)
            End Set
        End Property

#End Region

#Region "Business Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The uniqueness check is attached to NextNumber, so the broken rule is reported on
            ' that property.
            ValidationRules.AddRule(Of TransactionAutoNumber)(AddressOf CheckUniqueNumber, _NextNumberProperty)

            ' The uniqueness check also reads Active, Padding and Prefix, so changing any of them
            ' runs the NextNumber rules again and refreshes the result.
            ValidationRules.AddDependentProperty(_ActiveProperty, _NextNumberProperty)
            ValidationRules.AddDependentProperty(_PaddingProperty, _NextNumberProperty)
            ValidationRules.AddDependentProperty(_PrefixProperty, _NextNumberProperty)


        End Sub

        ''' <summary>
        ''' Every "{" becomes "{0:" so that a brace group formats the server date; "{yyMM}" turns
        ''' into "{0:yyMM}". A prefix without braces comes back as it is.
        ''' </summary>
        Private Shared Function FormatDatedPrefix(prefix As String, serverDate As DateTime) As String
            Return String.Format(prefix.Replace("{", "{0:"), serverDate)
        End Function

        Private Shared Function CheckUniqueNumber(ByVal target As TransactionAutoNumber, _
                                           ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Inactive numbering is never checked, and no query runs.
            If Not target.Active Then Return True

            ' Uses the database server's date, as number generation formats the prefix with a
            ' ServerDate value rather than the local clock.
            Dim serverDate As DateTime = ScalarCommand.Execute(Of DateTime)("SELECT GETDATE()")
            Dim datedPrefix As String = target.Prefix
            ' On a format error the unformatted prefix is kept and used in the query below.
            Try
                datedPrefix = FormatDatedPrefix(target.Prefix, serverDate)
            Catch ex As System.FormatException
                ' A half-typed brace group such as "INV{" is left to the Prefix pattern rule.
            End Try
            ' Finds the highest stored value that starts with the formatted prefix and is exactly
            ' Padding characters longer than it. ISNULL gives 0 when no value fits, and only the
            ' prefix is a parameter, since the table and column names are formatted into the SQL.
            ' With Prefix INV and Padding 5, only eight-character values starting with INV are
            ' compared.
            Dim maxNumberText As String = ScalarCommand.Execute(Of String)(String.Format("SELECT ISNULL(MAX({0}),0) FROM {1} 
									WHERE LEN({2})= {3} 
                  AND LEFT({4}, {5}) = @Prefix", target._FieldName, target._tableName, target._FieldName, target.Padding + datedPrefix.Length, target._FieldName, datedPrefix.Length), "@Prefix", datedPrefix)

            ' A "0" result is kept whole; otherwise the prefix length is cut off and any non-digit
            ' left is removed, so INV00042 becomes 00042 and parses to 42.
            maxNumberText = Regex.Replace(maxNumberText.Substring(If(maxNumberText = "0", 0, datedPrefix.Length)), "[^\d]", "") ' remove prefix
            Dim maxNumber As Integer = Int32.Parse(maxNumberText)

            ' The next number must be greater than the stored maximum: with 42 stored, NextNumber
            ' 42 fails and 43 passes.
            If maxNumber >= target.NextNumber Then
                e.Description = "This entry could cause a duplicate transaction number"
                Return False
            End If

            Return True
        End Function

#End Region

#Region " Transaction AutoNumber Info "

        ''' <summary>
        ''' Uses the class name without its namespace as the key in the Type column.
        ''' </summary>
        Public Shared Function UseAutoGenerator(ByVal value As Type) As Boolean
            Return UseAutoGenerator(value.Name)
        End Function

        ''' <summary>
        ''' Returns the IsActive flag of the settings row for this type.
        ''' </summary>
        Public Shared Function UseAutoGenerator(ByVal value As String) As Boolean
            Return ScalarCommand.Execute(Of Boolean)(String.Format("SELECT {0} FROM {1} WHERE {2} = @Type", "IsActive", "[cm].[AutomaticTransactionNumber]", "Type"), "@Type", value)
        End Function

        ''' <summary>
        ''' Same key as UseAutoGenerator: the class name without its namespace.
        ''' </summary>
        Public Shared Function GetNext(ByVal value As Type) As String
            Return GetNext(value.Name)
        End Function

        ''' <summary>
        ''' Runs the command through the data portal and returns the finished number text.
        ''' </summary>
        Public Shared Function GetNext(ByVal value As String) As String
            Return GenerateNumberCommand.Execute(value)
        End Function

        Public Shared Function GetDefaultText() As String
            Return "Automatic"
        End Function

        ''' <summary>
        ''' TableName and FieldName are not read from the settings row; they are kept on the object
        ''' for CheckUniqueNumber.
        ''' </summary>
        Public Shared Function GetTransactionAutoNumber(ByVal Type As String, ByVal TableName As String, ByVal FieldName As String) As TransactionAutoNumber
            Return DataPortal.FetchChild(Of TransactionAutoNumber)(Type, TableName, FieldName)
        End Function

        Private Sub New()
            ' require use of factory methods
        End Sub

#Region " Data Access "

        ''' <summary>
        ''' Throws DoesNotExistException when no settings row exists for the type. Values are loaded
        ''' with LoadProperty, so no rules run and the object is not marked dirty by the load.
        ''' </summary>
        Private Sub Child_Fetch(ByVal Type As String, ByVal TableName As String, ByVal FieldName As String)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Type", "[cm].[AutomaticTransactionNumber]", "Type")
                        .Parameters.AddWithValue("@Type", Type)

                        Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader())
                            If Not dr.Read Then
                                Throw New DoesNotExistException(Me.GetType)
                            End If

                            With dr
                                LoadProperty(Of String)(_TypeProperty, .GetString("Type"))
                                LoadProperty(Of Integer)(_NextNumberProperty, .GetInteger("NextNumber"))
                                LoadProperty(Of String)(_PrefixProperty, .GetString("Prefix"))
                                LoadProperty(Of Integer)(_PaddingProperty, .GetInteger("Padding"))
                                LoadProperty(Of Boolean)(_ActiveProperty, .GetBoolean("IsActive"))

                            End With

                            _tableName = TableName
                            _FieldName = FieldName
                        End Using
                    End With

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Sends the four editable values together with Type, which has no setter and so stays as
        ''' loaded; ReadProperty reads the values without authorization checks.
        ''' </summary>
        Private Sub Child_Update()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[cm].[updateAutomaticTransactionNumber]"

                        With cmd.Parameters
                            .AddWithValue("@NextNumber", ReadProperty(Of Integer)(_NextNumberProperty))
                            .AddWithValue("@Prefix", ReadProperty(Of String)(_PrefixProperty))
                            .AddWithValue("@Padding", ReadProperty(Of Integer)(_PaddingProperty))
                            .AddWithValue("@IsActive", ReadProperty(Of Boolean)(_ActiveProperty))
                            .AddWithValue("@Type", ReadProperty(Of String)(_TypeProperty))
                        End With

                        .ExecuteNonQuery()

                    End With

                End Using
            End Using
        End Sub

#End Region

#End Region

#Region " Command "

        '
        ' For security reasons (preventing command re-execution), the command
        ' can only be invoked from within the class
        ' 
        <Serializable()> _
        Private Class GenerateNumberCommand
            Inherits CommandBase

            ''' <summary>
            ''' Holds the complete number text, with prefix and padding, after DataPortal_Execute;
            ''' it stays Nothing if no row came back.
            ''' </summary>
            Private _NextNumber As String
            Public ReadOnly Property NextNumber() As String
                Get
                    Return _NextNumber
                End Get
            End Property

            Private _Type As String
            Private WriteOnly Property Type() As String
                Set(ByVal value As String)
                    _Type = value
                End Set
            End Property

            Private Sub BeforeServer()
                ' add tasks to be performed on the client before 
                ' invoking the DataPortal
            End Sub

            Private Sub AfterServer()
                ' add tasks to be performed on the client after
                ' invoking the DataPortal
            End Sub

            ''' <summary>
            ''' BeforeServer and AfterServer are empty hooks around the portal call. The data portal
            ''' may hand back a different instance, so the result is read from the returned cmd.
            ''' </summary>
            Public Shared Function Execute(ByVal Type As String) As String
                Dim cmd As New GenerateNumberCommand
                cmd.Type = Type
                cmd.BeforeServer()
                cmd = DataPortal.Execute(Of GenerateNumberCommand)(cmd)
                cmd.AfterServer()
                Return cmd.NextNumber
            End Function

            Private Sub New()
                ' require use of factory methods
            End Sub

#Region " Data Access "

            ' root object doesn't have child objects to fetch or update
            Protected Overloads Overrides Sub DataPortal_Execute()
                Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd = cm.Connection.CreateCommand

                        With cmd
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "[cm].[getNextAutomaticTransactionNumber]"

                            .Parameters.AddWithValue("@Type", _Type)

                            Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader())

                                ' With no row from the procedure, _NextNumber is never set and
                                ' GetNext returns Nothing.
                                If dr.Read Then

                                    Dim nextNumber As Integer = dr.GetInteger("NextNumber")
                                    Dim nextNumberText As String = nextNumber.ToString
                                    Dim prefix As String = dr.GetString("Prefix")
                                    Dim padding As Integer = dr.GetInteger("Padding")
                                    Dim serverDate As DateTime = dr.GetDateTime("ServerDate")

                                    ' A prefix without braces is kept as is, and the number is
                                    ' appended unpadded.
                                    Dim datedPrefix As String = FormatDatedPrefix(prefix, serverDate)
                                    ' The number is appended after the formatted prefix without
                                    ' padding first; zeros are inserted between the two
                                    ' afterwards.
                                    _NextNumber = String.Format("{0}{1}", datedPrefix, nextNumberText)

                                    ' When the number already has Padding digits or more, the
                                    ' count is zero or negative and the loop adds nothing: Padding
                                    ' 2 with number 123 gives INV123.
                                    Dim i As Integer = padding - nextNumberText.Length

                                    For inc As Integer = 1 To i
                                        ' Zeros are inserted at the length of the formatted
                                        ' prefix. For prefix INV, number 42 and Padding 5 this
                                        ' gives INV00042.
                                        _NextNumber = _NextNumber.Insert(datedPrefix.Length, "0")
                                    Next

                                End If

                            End Using


                        End With
                    End Using
                End Using
            End Sub
#End Region

        End Class

#End Region

    End Class
End Namespace
