' Reads trading terms from the [cm].[TradingTerm] table in three shapes. TradingTermDetailInfo
' fetches one row by id or by description and turns its term type and day count into due and aging
' dates. TradingTermInfo copies one reader row and shows the term type as a friendly name, and
' TradingTermInfoList runs the query and builds one TradingTermInfo per row. The list owns the
' reader and advances it, while each child reads only the current row. Every class has a private
' constructor, so instances come only through the factory methods and the data portal.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Common

    ''' <summary>
    ''' Single trading term loaded through the CSLA data portal; its registered properties are
    ''' filled only inside DataPortal_Fetch with LoadProperty, and callers get read-only values.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class TradingTermDetailInfo
        Inherits CalvefenReadOnlyBase(Of TradingTermDetailInfo)

#Region " Properties "

        Private Shared ReadOnly _IdProperty As _
            PropertyInfo(Of Integer) = _
                RegisterProperty(Of Integer)(Function(t) t.Id)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As _
            PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.Description)

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' The term type picks the branch that CalculateDueDate and CalculateAgingDate take; the
        ''' table stores it as an integer, which is converted on load.
        ''' </summary>
        Private Shared ReadOnly _TermProperty As _
            PropertyInfo(Of Enumerations.TradingTermType) = _
                RegisterProperty(Of Enumerations.TradingTermType)(Function(t) t.Term)

        Public ReadOnly Property Term() As Enumerations.TradingTermType
            Get
                Return GetProperty(_TermProperty)
            End Get
        End Property

        Private Shared ReadOnly _DaysProperty As _
            PropertyInfo(Of Integer) = _
                RegisterProperty(Of Integer)(Function(c) c.Days)

        Public ReadOnly Property Days() As Integer
            Get
                Return GetProperty(_DaysProperty)
            End Get
        End Property

        Private Shared ReadOnly _CustomersActiveProperty As _
            PropertyInfo(Of Boolean) = _
                RegisterProperty(Of Boolean)(Function(c) c.CustomersActive)

        Public ReadOnly Property CustomersActive() As Boolean
            Get
                Return GetProperty(_CustomersActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _SuppliersActiveProperty As _
            PropertyInfo(Of Boolean) = _
                RegisterProperty(Of Boolean)(Function(c) c.SuppliersActive)

        Public ReadOnly Property SuppliersActive() As Boolean
            Get
                Return GetProperty(_SuppliersActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsSystemRecordProperty As _
            PropertyInfo(Of Boolean) = _
                RegisterProperty(Of Boolean)(Function(c) c.IsSystemRecord)

        Public ReadOnly Property IsSystemRecord() As Boolean
            Get
                Return GetProperty(_IsSystemRecordProperty)
            End Get
        End Property

#End Region

#Region " Methods "
        ''' <summary>
        ''' Stays False when the fetch finds no row, so a lookup of an unknown id or description
        ''' still returns an object, with IsValid False and every property at its default.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

        ''' <summary>
        ''' Builds the due date from the transaction date according to Term; Cash is due on the
        ''' transaction date itself.
        ''' </summary>
        Public Function CalculateDueDate(ByVal transactionDate As Date) As Date
            Select Case Me.Term
                Case Enumerations.TradingTermType.Cash
                    Return transactionDate

                ' Days 0 makes this the same as Cash.
                Case Enumerations.TradingTermType.DaysFromInvoice
                    Return transactionDate.AddDays(Me.Days)

                ' Always lands on day 1 of the following month: a transaction on day 20 of month M
                ' gives day 1 of month M+1. The year comes from the shifted date, so December
                ' rolls into January of the next year.
                Case Enumerations.TradingTermType.EndOfMonth
                    Dim dueDate As Date = transactionDate.AddMonths(1)

                    Return New Date(dueDate.Year, transactionDate.AddMonths(1).Month, 1)

                Case Enumerations.TradingTermType.DaysFromNextMonth
                    Dim dueDate As Date = transactionDate.AddMonths(1)

                    dueDate = New Date(dueDate.Year, transactionDate.AddMonths(1).Month, 1)

                    ' Starts from day 1 of the following month and adds Days - 1, so Days 10 gives
                    ' day 10 of the next month and Days 1 gives day 1.
                    Return dueDate.AddDays(Me.Days - 1)

            End Select

        End Function

        ''' <summary>
        ''' Steps back from a due date by the term's offsets: none for Cash, Days for
        ''' DaysFromInvoice, one month for EndOfMonth, and a month plus Days for DaysFromNextMonth.
        ''' </summary>
        Public Function CalculateAgingDate(ByVal dueDate As Date) As Date

            Select Case Me.Term
                Case Enumerations.TradingTermType.Cash
                    Return dueDate

                Case Enumerations.TradingTermType.DaysFromInvoice
                    Return dueDate.AddDays(-Me.Days)

                Case Enumerations.TradingTermType.EndOfMonth
                    Return dueDate.AddMonths(-1)

                Case Enumerations.TradingTermType.DaysFromNextMonth
                    ' A due date on day 10 of month M with Days 10 first goes back to day 10 of
                    ' M-1, then ten days more to the last day of M-2.
                    Return dueDate.AddMonths(-1).AddDays(-Me.Days)

            End Select

        End Function

#End Region

#Region " Constructor "

        Private Sub New()

            ' require use of factory methods

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Fetch by primary key; the id is wrapped in a SingleCriteria so the data portal routes
        ''' the call to the DataPortal_Fetch below.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As TradingTermDetailInfo
            Return DataPortal.Fetch(Of TradingTermDetailInfo)(New SingleCriteria(Of TradingTermDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Looks up the id of the row whose Description matches, then fetches by that id; when
        ''' nothing matches, GetValueOrDefault turns the null result into 0 and the fetch runs for
        ''' id 0.
        ''' </summary>
        Public Shared Function GetObject(ByVal description As String) As TradingTermDetailInfo
            Return TradingTermDetailInfo.GetObject(ScalarCommand.Execute(Of Nullable(Of Integer))(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Description", "TradingTermId", "[cm].[TradingTerm]", "Description"), "@Description", description).GetValueOrDefault)
        End Function

        ''' <summary>
        ''' Reads at most one row; the id travels as a parameter, while the table and column names
        ''' are fixed text formatted into the SQL.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TradingTermDetailInfo, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @TradingTermId", "[cm].[TradingTerm]", "TradingTermId")
                        .Parameters.AddWithValue("@TradingTermId", criteria.Value)

                        Using dr As New ExtendedSafeDataReader(.ExecuteReader)

                            With dr
                                If .Read Then
                                    _isValid = True
                                    LoadProperty(_IdProperty, .GetInteger("TradingTermId"))
                                    LoadProperty(_DescriptionProperty, .GetString("Description"))
                                    ' TradingTermTypeId is an integer column, so
                                    ' LoadPropertyConvert converts it to the TradingTermType enum
                                    ' as it loads.
                                    LoadPropertyConvert(_TermProperty, .GetInteger("TradingTermTypeId"))
                                    LoadProperty(_DaysProperty, .GetInteger("NumberOfDays"))
                                    LoadProperty(_CustomersActiveProperty, .GetBoolean("CustomersActive"))
                                    LoadProperty(_SuppliersActiveProperty, .GetBoolean("SuppliersActive"))
                                    LoadProperty(_IsSystemRecordProperty, .GetBoolean("IsSystemRecord"))
                                End If
                            End With

                        End Using

                    End With

                End Using

            End Using

        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Lightweight list item filled from a reader row the parent list has already positioned;
    ''' unlike TradingTermDetailInfo it keeps plain fields and exposes Term as display text.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class TradingTermInfo
        Inherits CalvefenReadOnlyBase(Of TradingTermInfo)

#Region " Properties "

        Private _id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _id
            End Get
        End Property

        Private _description As String
        Public ReadOnly Property Description() As String
            Get
                Return _description
            End Get
        End Property

        ''' <summary>
        ''' Display text built from the term type enum in Child_Fetch, not the enum value itself.
        ''' </summary>
        Private _term As String
        Public ReadOnly Property Term() As String
            Get
                Return _term
            End Get
        End Property

        Private _days As Integer
        Public ReadOnly Property Days() As Integer
            Get
                Return _days
            End Get
        End Property

        Private _customersActive As Boolean
        Public ReadOnly Property CustomersActive() As Boolean
            Get
                Return _customersActive
            End Get
        End Property

        Private _suppliersActive As Boolean
        Public ReadOnly Property SuppliersActive() As Boolean
            Get
                Return _suppliersActive
            End Get
        End Property
        Private _isSystemRecord As Boolean
        Public ReadOnly Property IsSystemRecord() As Boolean
            Get
                Return _isSystemRecord
            End Get
        End Property
#End Region

#Region " Constructor "

        Private Sub New()

            ' require use of factory methods

        End Sub
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Friend, so only code in this assembly, such as TradingTermInfoList, builds items;
        ''' FetchChild passes the reader on to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As TradingTermInfo
            Return DataPortal.FetchChild(Of TradingTermInfo)(dr)
        End Function

        ''' <summary>
        ''' Reads the current row only and never calls Read, so the caller decides which row is
        ''' loaded.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _id = .GetInteger("TradingTermId")
                _description = .GetString("Description")
                ' The integer column is read as the enum, and its member name is then passed
                ' through ToFriendlyName for display.
                _term = .GetEnum(Of Enumerations.TradingTermType)("TradingTermTypeId").ToString.ToFriendlyName
                _days = .GetInteger("NumberOfDays")
                _customersActive = .GetBoolean("CustomersActive")
                _suppliersActive = .GetBoolean("SuppliersActive")
                _isSystemRecord = .GetBoolean("IsSystemRecord")
            End With
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Read-only collection of TradingTermInfo holding either every trading term or only those
    ''' modified since a given time.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class TradingTermInfoList
        Inherits CalvefenReadOnlyListBase(Of TradingTermInfoList, TradingTermInfo)

#Region " Constructor "

        Private Sub New()
            'Enforce Factory Use
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The parameterless fetch passes a null date, which leaves the WHERE clause off and loads
        ''' every row.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            Me.DataPortal_Fetch(New SingleCriteria(Of TradingTermInfoList, Nullable(Of Date))(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TradingTermInfoList, Nullable(Of Date)))
            ' The list is read-only after loading, so it is opened for Add here, and list-changed
            ' events are held back until all rows are in.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = String.Format("SELECT {0}, {1}, {2}, {3}, {4}, {5}, {6} FROM {7}", "TradingTermId", "Description", "TradingTermTypeId", "NumberOfDays", "CustomersActive", "SuppliersActive", "IsSystemRecord", "[cm].[TradingTerm]")

                        ' With a date, only rows whose LastModifiedOn is on or after it are
                        ' returned.
                        If criteria.Value.HasValue Then
                            .CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                            .Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                        End If

                        Using dr As New ExtendedSafeDataReader(.ExecuteReader)

                            ' Each row becomes one item; the SELECT column list above covers every
                            ' column that Child_Fetch reads.
                            While dr.Read
                                Me.Add(TradingTermInfo.GetObject(dr))
                            End While

                        End Using

                    End With

                End Using

            End Using

            ' Locks the list again and turns events back on, undoing the setup done before the
            ' query.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub
#End Region

    End Class

End Namespace
