' Defines two transaction structures: a list of line corrections filled from a reader its parent
' already has open, and a read-only list of account posting totals for a batch.
' PostingInfoList.GetList queries the batch postings table function, sorted by account code, and
' builds one PostingInfo per row from that reader. The list is unlocked while it fills and locked
' again afterwards. Both fill loops switch off list-changed events during loading and switch them
' back on when done.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace Common.Transaction

#Region " Transaction Line Correction List "

    <Serializable()> _
    Public Class TransactionLineCorrectionList
        Inherits CalvefenBusinessListBase(Of TransactionLineCorrectionList, TransactionLineCorrection)

#Region " Constructor "

        Public Sub New()
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Returns the owning TransactionCorrection, or Nothing when the list has no parent. The
        ''' CType conversion throws if the parent is some other type.
        ''' </summary>
        Friend ReadOnly Property RootParent() As TransactionCorrection
            Get
                If Me.Parent Is Nothing Then
                    Return Nothing
                End If
                Return CType(Me.Parent, TransactionCorrection)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Called while the caller reads results. The reader is passed through, and Child_Fetch
        ''' consumes rows from the reader's current position until Read returns False.
        ''' </summary>
        Friend Shared Function GetList(ByVal type As TransactionType, _
                                       ByVal TransactionTypeFullName As String, _
                                       ByVal edr As ExtendedSafeDataReader) As TransactionLineCorrectionList
            Return DataPortal.FetchChild(Of TransactionLineCorrectionList) _
                             (type, TransactionTypeFullName, edr)
        End Function

        Private Sub Child_Fetch(ByVal type As TransactionType, _
                                ByVal TransactionTypeFullName As String, _
                                ByVal edr As ExtendedSafeDataReader)
            ' Suppressing events stops each Add from notifying bound controls; they are turned
            ' back on after the loop.
            Me.RaiseListChangedEvents = False
            While edr.Read
                ' The transaction type and full name go unchanged to every child, together with
                ' the reader positioned on its row.
                Me.Add(TransactionLineCorrection.GetObject(type, TransactionTypeFullName, edr))
            End While
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region

    ''' <summary>
    ''' One account's posting summary for a batch: account id, code, description, and debit and
    ''' credit totals.
    ''' </summary>
    <Serializable()> _
    Public Class PostingInfo
        Inherits CalvefenReadOnlyBase(Of PostingInfo)

#Region " Constructor "
        Private Sub New()
        End Sub
#End Region

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(IdProperty)
            End Get
        End Property

        Public ReadOnly Property AccountCode() As String
            Get
                Return GetProperty(AccountCodeProperty)
            End Get
        End Property

        Public ReadOnly Property AccountDescription() As String
            Get
                Return GetProperty(AccountDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property Debit() As Decimal
            Get
                Return GetProperty(DebitProperty)
            End Get
        End Property

        Public ReadOnly Property Credit() As Decimal
            Get
                Return GetProperty(CreditProperty)
            End Get
        End Property

#End Region

#Region " Property Declarations "

        Private Shared ReadOnly IdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Id)

        Private Shared ReadOnly AccountCodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.AccountCode)

        Private Shared ReadOnly AccountDescriptionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.AccountDescription)

        Private Shared ReadOnly DebitProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.Debit)

        Private Shared ReadOnly CreditProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.Credit)

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Builds from the reader's current row without advancing it, so the caller drives Read.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As PostingInfo
            Return DataPortal.FetchChild(Of PostingInfo)(dr)
        End Function

        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                LoadProperty(IdProperty, .GetInteger("AccountId"))
                LoadProperty(AccountCodeProperty, .GetString("AccountCode"))
                LoadProperty(AccountDescriptionProperty, .GetString("AccountDescription"))
                ' Only positive totals are loaded. A zero or negative total leaves the property at
                ' its Decimal default, so a DebitTotal of -5 shows as a Debit of 0.
                If .GetDecimal("DebitTotal") > 0 Then
                    LoadProperty(DebitProperty, .GetDecimal("DebitTotal"))
                End If
                If .GetDecimal("CreditTotal") > 0 Then
                    LoadProperty(CreditProperty, .GetDecimal("CreditTotal"))
                End If
            End With
        End Sub

#End Region

    End Class

    <Serializable()> _
    Public Class PostingInfoList
        Inherits CalvefenReadOnlyListBase(Of PostingInfoList, PostingInfo)

#Region " Constructor "
        Private Sub New()
        End Sub
#End Region

#Region " Factory Methods "

        Public Shared Function GetList(ByVal BatchNo As Integer) As PostingInfoList
            Return DataPortal.Fetch(Of PostingInfoList)(New SingleCriteria(Of PostingInfoList, Integer)(BatchNo))
        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PostingInfoList, Integer))
            ' The list is normally read-only; this is lifted so Add works during the fill, then
            ' restored below.
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' Uses the company's platform connection; the nested Using blocks dispose the reader,
            ' command and connection manager in turn.
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
                ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.Text
                        ' The batch number is passed as a parameter to the table function, and the
                        ' rows come back sorted by AccountCode, which is the list's order.
                        .CommandText = "SELECT * FROM [trn].[BatchPostings](@BatchNo) ORDER BY AccountCode"
                        .Parameters.AddWithValue("@BatchNo", criteria.Value)
                    End With
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(PostingInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class


End Namespace
