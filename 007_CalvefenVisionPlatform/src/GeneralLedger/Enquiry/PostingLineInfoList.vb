' Loads the ledger posting history of one account between two dates into a read-only list of
' read-only line objects. Code in the same assembly calls PostingLineInfoList.GetList, which packs
' the account and the dates into a private criteria object and hands it to the CSLA data portal.
' DataPortal_Fetch then runs the gl.getPostingHistory stored procedure and, for each row of the
' reader, asks PostingLineInfo.GetObject to build a child whose Child_Fetch copies that row's
' columns into registered properties. The list is unlocked while it is filled and locked again
' afterwards, so consumers only ever see it as read-only. Each line also exposes its data through
' IEnquiryDetail, with several of that interface's members fixed at default values.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Interfaces
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Csla
Imports Csla.Data

Namespace GeneralLedger.Enquiry

#Region " Period Activity "

    ''' <summary>
    ''' One posting row that callers cannot change: every value is placed by Child_Fetch through
    ''' LoadProperty, and no property has a public setter. The IEnquiryDetail members are
    ''' implemented by private properties, so they can only be reached through an interface
    ''' reference.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class PostingLineInfo
        Inherits Core.CalvefenReadOnlyBase(Of PostingLineInfo)
        Implements Core.IEnquiryDetail

#Region " Business Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Holds the row's TransactionId column, whereas the IEnquiryDetail.TransactionId member
        ''' further down returns 0, so code that reads through the interface will not find this
        ''' value there.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        ''' <summary>
        ''' Filled from the ExternalReference column, while TransactionNumber receives the column
        ''' named Reference; any change to the mapping in Child_Fetch must keep this pairing.
        ''' </summary>
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Debit and Credit are loaded from separate columns exactly as returned; no netting or
        ''' sign change happens in this class.
        ''' </summary>
        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)
        Public ReadOnly Property Debit() As Decimal
            Get
                Return GetProperty(_DebitProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)
        Public ReadOnly Property Credit() As Decimal
            Get
                Return GetProperty(_CreditProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _BatchNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BatchNo)
        Public ReadOnly Property BatchNo() As Integer
            Get
                Return GetProperty(_BatchNoProperty)
            End Get
        End Property

        Private Shared ReadOnly _SequenceNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SequenceNo)
        Public ReadOnly Property SequenceNo() As Integer
            Get
                Return GetProperty(_SequenceNoProperty)
            End Get
        End Property

        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        Public ReadOnly Property ProjectDescription() As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _CustomerCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerCode)
        Public ReadOnly Property CustomerCode() As String
            Get
                Return GetProperty(_CustomerCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CustomerDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerDescription)
        Public ReadOnly Property CustomerDescription() As String
            Get
                Return GetProperty(_CustomerDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierCode)
        Public ReadOnly Property SupplierCode() As String
            Get
                Return GetProperty(_SupplierCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierDescription)
        Public ReadOnly Property SupplierDescription() As String
            Get
                Return GetProperty(_SupplierDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed rather than registered, so Child_Fetch does not need to load it. It takes the
        ''' enum member name of TransactionType and passes it through the ToFriendlyName string
        ''' extension, so it follows whatever TransactionType holds.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        ''' <summary>
        ''' Taken from the EntryTime column and kept separate from TransactionDate, so the two dates
        ''' can differ.
        ''' </summary>
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        ''' <summary>
        ''' Taken from the UserName column of the row.
        ''' </summary>
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        ''' <summary>
        ''' The field is registered with Protected visibility but is read through a Private
        ''' property, so the object id leaves this class only through IEnquiryDetail.ObjectId.
        ''' </summary>
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)
        Private ReadOnly Property ObjectId() As Integer
            Get
                Return GetProperty(_ObjectIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Like ObjectId, this value is visible outside the class only through the IEnquiryDetail
        ''' implementation.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)
        Private ReadOnly Property ObjectType() As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

#End Region

#Region " IEnquiryDetail "

#Region " Unused Properties "

        ''' <summary>
        ''' These six interface members have no backing data in a posting row. Nothing becomes 0 for
        ''' the Integer members and an empty Nullable for AlternateTransactionType, and callers
        ''' going through IEnquiryDetail always receive those values.
        ''' </summary>
        Private ReadOnly Property LineNumber() As Integer Implements Core.IEnquiryDetail.LineNumber
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionType() As Nullable(Of TransactionType) Implements Core.IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property TransactionId() As Integer Implements Core.IEnquiryDetail.TransactionId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId() As Integer Implements Core.IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property SourceOrderId() As Integer Implements Core.IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId() As Integer Implements Core.IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Wraps the non-nullable registered enum in Nullable, so through the interface this member
        ''' always has a value, unlike AlternateTransactionType.
        ''' </summary>
        Private ReadOnly Property TransactionType1() As Nullable(Of TransactionType) Implements Core.IEnquiryDetail.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The trailing 1 keeps these interface implementations from clashing with the properties
        ''' of the same name; each one simply returns that property.
        ''' </summary>
        Private ReadOnly Property ObjectId1() As Integer Implements Core.IEnquiryDetail.ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        Private ReadOnly Property ObjectType1() As ObjectType Implements Core.IEnquiryDetail.ObjectType
            Get
                Return ObjectType
            End Get
        End Property

        Private ReadOnly Property AuditNo1() As String Implements Core.IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Protected, so outside code cannot call New directly; instances come from the data portal
        ''' through GetObject.
        ''' </summary>
        Protected Sub New()

        End Sub

        ''' <summary>
        ''' PostingLineInfoList.DataPortal_Fetch calls this once per row. The reader must already be
        ''' positioned on a row by Read, because FetchChild passes it to Child_Fetch, which reads
        ''' only the current row and does not advance the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As PostingLineInfo

            Return DataPortal.FetchChild(Of PostingLineInfo)(edr)

        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Columns are read by name, so the order of columns in the result set does not matter,
            ' but every name here must match what the stored procedure returns.
            With edr

                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                ' LoadPropertyConvert turns the integer TransactionTypeId into the TransactionType
                ' enum; for example, an id of 3 loads whichever member has the underlying value 3.
                LoadPropertyConvert(_TransactionTypeProperty, .GetInteger("TransactionTypeId"))
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_DebitProperty, .GetDecimal("Debit"))
                LoadProperty(_CreditProperty, .GetDecimal("Credit"))

                ' All three code and description pairs are read for every row, whichever of them
                ' the posting actually relates to.
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_CustomerCodeProperty, .GetString("CustomerCode"))
                LoadProperty(_CustomerDescriptionProperty, .GetString("CustomerDescription"))
                LoadProperty(_SupplierCodeProperty, .GetString("SupplierCode"))
                LoadProperty(_SupplierDescriptionProperty, .GetString("SupplierDescription"))

                LoadProperty(_BatchNoProperty, .GetInteger("BatchNo"))
                LoadProperty(_SequenceNoProperty, .GetInteger("SequenceNo"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("EntryTime"))
                LoadProperty(_CreatedByProperty, .GetString("UserName"))
                LoadProperty(_ObjectIdProperty, .GetInteger("ObjectId"))
                LoadProperty(_ObjectTypeProperty, .GetInteger("ObjectType"))

            End With

        End Sub

#End Region

    End Class

#End Region

#Region " Period Activity list "

    ''' <summary>
    ''' Read-only collection of PostingLineInfo that is built only through GetList; the private
    ''' constructor leaves the data portal as the only way to create it.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class PostingLineInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of PostingLineInfoList, PostingLineInfo)

#Region " Factory Methods "

        Private Sub New()

        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly can request a history. The account and dates are
        ''' passed to the stored procedure unchanged, and that procedure alone decides how the date
        ''' range is bounded.
        ''' </summary>
        Friend Overloads Shared Function GetList(ByVal AccountId As Integer, ByVal StartDate As DateTime, ByVal EndDate As DateTime) As PostingLineInfoList

            Return DataPortal.Fetch(Of PostingLineInfoList)(New AccountTransactionViewCriteria(AccountId, StartDate, EndDate))

        End Function

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch(ByVal criteria As AccountTransactionViewCriteria)

            ' The base list rejects Add while IsReadOnly is true, so the flag is lifted for the
            ' fill. List-changed events are switched off so that bound clients do not get a
            ' notification for every added row.
            MyBase.IsReadOnly = False : Me.RaiseListChangedEvents = False

            ' Opens a connection of the Platform type through the company manager. The nested
            ' Using blocks dispose the reader, then the command, then the connection, even if a
            ' read throws.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[getPostingHistory]"
                    cmd.Parameters.AddWithValue("@AccountId", criteria.AccountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Each Read moves to the next row, and one child is added per row in the
                        ' order the procedure returns them; if there are no rows, the list stays
                        ' empty.
                        Do While edr.Read()

                            Me.Add(PostingLineInfo.GetObject(edr))

                        Loop
                    End Using
                End Using
            End Using

            ' Locks the list and turns notifications back on once filling has finished, so the
            ' caller receives a read-only list.
            MyBase.IsReadOnly = True : Me.RaiseListChangedEvents = True

        End Sub

#End Region

#Region " Criteria "

        ''' <summary>
        ''' Marked Serializable so the data portal can carry it across process boundaries. It
        ''' delivers the three inputs to DataPortal_Fetch, which the portal matches by this
        ''' parameter type.
        ''' </summary>
        <Serializable()> _
        Private Class AccountTransactionViewCriteria
            Inherits CriteriaBase

            Private _startDate As DateTime
            Public ReadOnly Property StartDate() As DateTime
                Get
                    Return _startDate
                End Get
            End Property

            Private _endDate As DateTime
            Public ReadOnly Property EndDate() As DateTime
                Get
                    Return _endDate
                End Get
            End Property

            Private _accountId As Integer
            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _accountId
                End Get
            End Property

            ''' <summary>
            ''' Stores the values exactly as given; no check is made here on the order of the two
            ''' dates or on the account id.
            ''' </summary>
            Public Sub New(ByVal AccountId As Integer, ByVal StartDate As DateTime, ByVal EndDate As DateTime)

                _startDate = StartDate
                _endDate = EndDate
                _accountId = AccountId

            End Sub

        End Class

#End Region

    End Class

#End Region
End Namespace
