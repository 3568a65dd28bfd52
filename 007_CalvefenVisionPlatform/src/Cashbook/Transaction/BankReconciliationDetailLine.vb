' Models bank reconciliation lines as CSLA child objects, each one a transaction row from a data
' reader, grouped in a list under a BankReconciliation parent. Lines are built only through the
' Friend factories, which go through the CSLA data portal to Child_Fetch. Ticking lines, one at a
' time or all at once through the list's SetPresented, changes TempPresented and marks lines
' dirty. When the parent is saved, it passes itself and a Process flag through the list's
' Child_Update, and each line that is saved writes its state with a single merge stored procedure.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Reflection
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace Cashbook.Transaction

    ''' <summary>
    ''' One transaction row in a reconciliation; every value except Presented and TempPresented is
    ''' read-only and is set only by Child_Fetch.
    ''' </summary>
    <Serializable()>
    Public Class BankReconciliationDetailLine
        Inherits CalvefenGeneralBusinessBase(Of BankReconciliationDetailLine)

#Region " Business Properties & Methods "

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionDateProperty As Csla.PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)

        Public ReadOnly Property AccountId() As Integer
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _AccountIdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AccountId)

        Public ReadOnly Property GroupReference() As String
            Get
                Return GetProperty(_GroupReferenceProperty)
            End Get
        End Property
        Private Shared ReadOnly _GroupReferenceProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupReference)

        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property
        Private Shared ReadOnly _ReferenceProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        Public ReadOnly Property Debit() As Decimal
            Get
                Return GetProperty(_DebitProperty)
            End Get
        End Property
        Private Shared ReadOnly _DebitProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)

        Public ReadOnly Property Credit() As Decimal
            Get
                Return GetProperty(_CreditProperty)

            End Get
        End Property
        Private Shared ReadOnly _CreditProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)

        Public ReadOnly Property TransactionType() As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionTypeProperty As Csla.PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)

        ''' <summary>
        ''' Nullable because BatchNo can be DBNull in the reader, in which case Child_Fetch loads
        ''' Nothing.
        ''' </summary>
        Public ReadOnly Property BatchNumber() As Integer?
            Get
                Return GetProperty(_BatchNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _BatchNumberProperty As Csla.PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(c) c.BatchNumber)

        Public Property Presented() As Boolean
            Get
                Return GetProperty(_PresentedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_PresentedProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _PresentedProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Presented)

        ''' <summary>
        ''' TempPresented is the flag that SetPresented changes and DoInsertUpdate saves; Presented
        ''' is loaded from the reader but is not sent to the merge procedure.
        ''' </summary>
        Public Property TempPresented() As Boolean
            Get
                Return GetProperty(_TempPresentedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_TempPresentedProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _TempPresentedProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TempPresented)

        ''' <summary>
        ''' Uses LoadProperty rather than SetProperty, so no rule checks or property-changed
        ''' notifications run, and then marks the line dirty by hand only when the value really
        ''' changes; SetPresented(True) on a line already True leaves it clean, so it is not written
        ''' on save.
        ''' </summary>
        Friend Sub SetPresented(ByVal value As Boolean)
            If value <> Me.TempPresented Then
                LoadProperty(_TempPresentedProperty, value)
                MarkDirty()
            End If
        End Sub

        Public ReadOnly Property ChequeNumber() As String
            Get
                Return GetProperty(_ChequeNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _ChequeNumberProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ChequeNumber)


#End Region

        ''' <summary>
        ''' Lets the list force an unchanged line to be saved, because the CSLA base list only
        ''' updates children that are new or dirty.
        ''' </summary>
        Friend Sub SetDirty()
            MarkDirty()
        End Sub

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Adds no rules of its own beyond those of the base class.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region " Authorization Rules "


#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Turning off IEditableObject stops data binding from running BeginEdit, CancelEdit and
        ''' EndEdit on the line as grid rows are entered and left.
        ''' </summary>
        Private Sub New()
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Reads the reader's current row; the caller is responsible for positioning the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As Platform.Core.Data.ExtendedSafeDataReader) As BankReconciliationDetailLine
            Return DataPortal.FetchChild(Of BankReconciliationDetailLine)(edr)
        End Function
        Friend Shared Function NewObject() As BankReconciliationDetailLine
            Return DataPortal.CreateChild(Of BankReconciliationDetailLine)
        End Function
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Insert and update share DoInsertUpdate because the stored procedure merges by
        ''' transaction id, so new and existing lines are written the same way.
        ''' </summary>
        Protected Overloads Sub Child_Insert(ByVal parent As BankReconciliation, ByVal Process As Boolean)
            DoInsertUpdate(parent, Process)
        End Sub

        Protected Overloads Sub Child_Update(ByVal parent As BankReconciliation, ByVal Process As Boolean)
            DoInsertUpdate(parent, Process)
        End Sub

        ''' <summary>
        ''' Column names must match the caller's result set; TransactionTypeId is cast straight to
        ''' the TransactionType enumeration, so an integer with no matching member still loads as
        ''' that raw value.
        ''' </summary>
        Protected Sub Child_Fetch(ByVal edr As Platform.Core.Data.ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_AccountIdProperty, .GetInteger("BankAccountId"))
                LoadProperty(_GroupReferenceProperty, .GetString("GroupReference"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_DebitProperty, .GetDecimal("Debit"))
                LoadProperty(_CreditProperty, .GetDecimal("Credit"))
                LoadProperty(_TransactionTypeProperty, CType(.GetInteger("TransactionTypeId"), Core.Enumerations.TransactionType))
                LoadProperty(_BatchNumberProperty, If(.IsDBNull(.GetOrdinal("BatchNo")), Nothing, CType(.GetInteger("BatchNo"), Integer?)))
                LoadProperty(_TempPresentedProperty, .GetBoolean("TempPresented"))
                LoadProperty(_PresentedProperty, .GetBoolean("Presented"))
                LoadProperty(_ChequeNumberProperty, .GetString("ChequeNumber"))
            End With
        End Sub

        Private Sub DoInsertUpdate(ByVal parent As BankReconciliation, ByVal Process As Boolean)
            Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Platform.Core.Data.ConnectionManager.GetCompanyManager(Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    With cm
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[cb].[mergeBankReconciliationLine]"
                        .Parameters.AddWithValue("@TransactionId", Id)
                        .Parameters.AddWithValue("@TempPresented", TempPresented)
                        .Parameters.AddWithValue("@Processed", Process)
                        .Parameters.AddWithValue("@BankReconciliationId", parent.BankReconciliationId)

                        ' A fixed application key string is sent with every line, together with
                        ' the current user's name for the last-modified field.
                        .Parameters.AddWithValue("@ApplicationKey", "Vision453609U")
                        .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)

                        .ExecuteNonQuery()
                    End With
                End Using

            End Using
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Collection of lines belonging to one reconciliation, exposed to callers through
    ''' IBankReconciliationLineList.
    ''' </summary>
    <Serializable()>
    Public Class BankReconciliationDetailLineList
        Inherits CalvefenBusinessListBase(Of BankReconciliationDetailLineList, BankReconciliationDetailLine)
        Implements IBankReconciliationLineList

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Switches off list-change events while each line is updated so bound controls do not
        ''' refresh once per line; ResetBindings then raises a single reset so the UI redraws the
        ''' whole list, and lines whose flag already matches value stay clean.
        ''' </summary>
        Friend Sub SetPresented(ByVal value As Boolean)
            Me.RaiseListChangedEvents = False
            For Each bank As BankReconciliationDetailLine In Me
                bank.SetPresented(value)
            Next
            Me.RaiseListChangedEvents = True
            Me.ResetBindings()
        End Sub

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Private so that the list is created only by the data portal through the factories below.
        ''' </summary>
        Private Sub New()
            'prevent other instantiations
        End Sub

        Friend Shared Function NewList() As BankReconciliationDetailLineList
            Return DataPortal.CreateChild(Of BankReconciliationDetailLineList)()
        End Function

        Friend Shared Function GetList(ByVal edr As Platform.Core.Data.ExtendedSafeDataReader) As BankReconciliationDetailLineList
            Return DataPortal.FetchChild(Of BankReconciliationDetailLineList)(edr)
        End Function

        ''' <summary>
        ''' Passes the group reference to the data portal as the fetch criteria instead of a reader.
        ''' </summary>
        Friend Shared Function GetList(ByVal pGroupRef As String) As BankReconciliationDetailLineList
            Return DataPortal.FetchChild(Of BankReconciliationDetailLineList)(pGroupRef)
        End Function

#End Region

#Region " Data Access "

        Protected Overloads Sub Child_Update(ByVal parent As BankReconciliation, ByVal Process As Boolean)
            If Not parent Is Nothing And Process Then
                Me.ToList.ForEach(Sub(obj) obj.SetDirty)
            End If
            MyBase.Child_Update(parent, Process)
        End Sub

#End Region

#Region " ParentLinks "

        ''' <summary>
        ''' Returns the list's parent through the reconciliation transaction interface.
        ''' </summary>
        Public ReadOnly Property RootParent As IBankReconciliationTransaction Implements IBankReconciliationLineList.RootParent
            Get
                Return Parent
            End Get
        End Property

#End Region

    End Class

End Namespace
