' Summarises a list of bank reconciliation detail lines as one read-only row: date and group
' reference come from the first detail, amounts are summed, and a three-state presented flag is
' worked out from the details. The owning list builds each instance through NewObject, which runs
' Child_Create with the detail list. Setting TempPresented runs a rule that pushes the value down
' to every detail. A detail's own TempPresented change comes back up through OnChildChanged and
' recomputes the flag. Saving does nothing at this level beyond passing the parent and Process
' flag on to the detail lines through the field manager.
Imports Csla
Imports System.Linq
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Cashbook.Transaction
<Serializable()> _
Public Class BankReconciliationLine
    Inherits CalvefenGeneralBusinessBase(Of BankReconciliationLine)
    Implements IBankReconciliationLine

#Region " Extended Properties "

    'For BankRecon
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return 0
        End Get
    End Property

    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
    Public ReadOnly Property TransactionDate() As DateTime Implements IBankReconciliationLine.TransactionDate
        Get
            Return ReadProperty(_TransactionDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _GroupReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupReference)
    Public ReadOnly Property GroupReference() As String Implements IBankReconciliationLine.GroupReference
        Get
            Return ReadProperty(_GroupReferenceProperty)
        End Get
    End Property

    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    Public ReadOnly Property Reference() As String Implements IBankReconciliationLine.Reference
        Get
            Return ReadProperty(_ReferenceProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String Implements IBankReconciliationLine.Description
        Get
            Return ReadProperty(_DescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)
    Public ReadOnly Property Debit() As Decimal Implements IBankReconciliationLine.Debit
        Get
            Return ReadProperty(_DebitProperty)
        End Get
    End Property

    Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)
    Public ReadOnly Property Credit() As Decimal Implements IBankReconciliationLine.Credit
        Get
            Return ReadProperty(_CreditProperty)
        End Get
    End Property

    ''' <summary>
    ''' Nets the two totals and clamps at zero, so at most one of NetDebit and NetCredit is
    ''' non-zero; for example, Debit 150 and Credit 40 give NetDebit 110 and NetCredit 0.
    ''' </summary>
    Public ReadOnly Property NetDebit() As Decimal
        Get
            If Debit - Credit < 0 Then Return 0
            Return Debit - Credit
        End Get
    End Property

    ''' <summary>
    ''' Mirror of NetDebit: Credit 40 and Debit 150 give 0 here, while Credit 90 and Debit 30 give
    ''' 60.
    ''' </summary>
    Public ReadOnly Property NetCredit() As Decimal
        Get
            If Credit - Debit < 0 Then Return 0
            Return Credit - Debit
        End Get
    End Property

    Private Shared ReadOnly _BatchNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BatchNumber)
    Public ReadOnly Property BatchNumber() As Integer
        Get
            Return ReadProperty(_BatchNumberProperty)
        End Get
    End Property

    ''' <summary>
    ''' Nullable so the row can show a mixed state when only some of its details are presented (see
    ''' IsPresented).
    ''' </summary>
    Private Shared ReadOnly _TempPresentedProperty As PropertyInfo(Of Boolean?) = RegisterProperty(Of Boolean?)(Function(c) c.TempPresented)
    Public Property TempPresented() As Boolean? Implements IBankReconciliationLine.TempPresented
        Get
            Return ReadProperty(_TempPresentedProperty)
        End Get

        Set(ByVal value As Boolean?)
            SetProperty(_TempPresentedProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _DetailLinesProperty As PropertyInfo(Of BankReconciliationDetailLineList) = RegisterProperty(Of BankReconciliationDetailLineList)(Function(c) c.DetailLines)
    Public ReadOnly Property DetailLines() As BankReconciliationDetailLineList Implements IBankReconciliationLine.DetailLines
        Get
            Return ReadProperty(_DetailLinesProperty)
        End Get
    End Property

    Private Shared ReadOnly _DetailCountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DetailCount)
    Public ReadOnly Property DetailCount() As Integer Implements IBankReconciliationLine.DetailCount
        Get
            Return ReadProperty(_DetailCountProperty)
        End Get
    End Property

    ''' <summary>
    ''' Lets the owning list force this row to count as changed, so that the list's Child_Update
    ''' reaches every row and its details even when nothing on the row was edited.
    ''' </summary>
    Friend Sub SetDirty()
        MarkDirty()
    End Sub

#End Region

#Region " Business Rules "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' Hooks TempPresentedValueChanged to TempPresented, so a user-set value on the row is
        ' pushed down to the detail lines.
        ValidationRules.AddRule(AddressOf TempPresentedValueChanged, _TempPresentedProperty)
    End Sub

    ''' <summary>
    ''' Acts only when RuleState reports PropertyHasChanged, and only when the new value is not
    ''' Nothing. Clearing the flag to Nothing leaves the details untouched. It always returns True,
    ''' so it never makes the object invalid and serves only for its side effect.
    ''' </summary>
    Private Shared Function TempPresentedValueChanged(ByVal target As BankReconciliationLine, _
                                                      ByVal e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState = Validation.ValidationRuleState.PropertyHasChanged Then
            If target.TempPresented.HasValue Then
                ' Each detail change raises a child-changed notification, which OnChildChanged
                ' answers with LoadProperty rather than SetProperty, so the recomputed value does
                ' not run this rule again.
                target.DetailLines.SetPresented(target.TempPresented.Value)
            End If
        End If
        Return True
    End Function

#End Region

    Private Sub New()
        ' require use of factory method
        DisableIEditableObject = True
    End Sub

    Friend Shared Function NewObject(ByVal DetailLineList As BankReconciliationDetailLineList) As BankReconciliationLine
        ' The detail list is passed through the data portal to Child_Create, which becomes the
        ' list's owner.
        Return DataPortal.CreateChild(Of BankReconciliationLine)(DetailLineList)
    End Function

    Private Sub Child_Insert(ByVal parentObj As BankReconciliation, _
                             ByVal Process As Boolean)
        DoInsertUpdate(parentObj, Process)
    End Sub

    Private Sub Child_Update(ByVal parentObj As BankReconciliation, _
                             ByVal Process As Boolean)
        DoInsertUpdate(parentObj, Process)
    End Sub

    ''' <summary>
    ''' Insert and update are handled the same way: the row holds no persisted data of its own, so
    ''' UpdateChildren saves the detail list with the same parent and Process arguments.
    ''' </summary>
    Private Sub DoInsertUpdate(ByVal parentObj As BankReconciliation, _
                               ByVal Process As Boolean)
        FieldManager.UpdateChildren(parentObj, Process)
    End Sub

    ''' <summary>
    ''' The detail list must hold at least one line, because First throws on an empty sequence; the
    ''' fetching list creates rows only after adding a detail.
    ''' </summary>
    Protected Sub Child_Create(ByVal DetailLineList As BankReconciliationDetailLineList)
        Dim DetailLineCount As Integer = DetailLineList.Count
        Dim DetailLine As BankReconciliationDetailLine = DetailLineList.First
        Me.LoadProperty(_DetailLinesProperty, DetailLineList)
        Me.LoadProperty(_TransactionDateProperty, DetailLine.TransactionDate)
        Me.LoadProperty(_GroupReferenceProperty, DetailLine.GroupReference)
        ' A grouped row has no single reference or description, so "..." is shown whenever there
        ' is more than one detail; a single detail shows its own values.
        Me.LoadProperty(_ReferenceProperty, If(DetailLineCount > 1, _
                        "...", DetailLine.Reference))
        Me.LoadProperty(_DescriptionProperty, If(DetailLineCount > 1, _
                        "...", DetailLine.Description))
        ' Sums over DetailLines, which reads the list loaded two lines above, so this ordering
        ' must be kept. Example: details with debits 100 and 25 give Debit 125.
        Me.LoadProperty(_DebitProperty, DetailLines.Sum(Function(obj) _
                        obj.Debit))
        Me.LoadProperty(_CreditProperty, DetailLines.Sum(Function(obj) _
                        obj.Credit))
        ' Nothing assigned to an Integer property becomes 0, so a grouped row shows batch 0
        ' instead of any one detail's batch number.
        Me.LoadProperty(_BatchNumberProperty, If(DetailLineCount <= 1, _
                        DetailLine.BatchNumber, Nothing))
        ' The presented state is derived from the details and is not copied from the first one.
        Me.LoadProperty(_TempPresentedProperty, Me.IsPresented())
        Me.LoadProperty(_DetailCountProperty, DetailLineCount)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the details hold both a False and a True TempPresented, False when some
    ''' are False and none are True, and True otherwise. For example, details True, False, True give
    ''' Nothing, and False, False give False.
    ''' </summary>
    Private Function IsPresented() As Boolean?
        If Me.DetailLines.Any(Function(obj) obj.TempPresented = False) Then
            If Me.DetailLines.Any(Function(obj) obj.TempPresented = True) Then
                Return Nothing
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only a child TempPresented change is handled here; any other child change passes straight to
    ''' the base handler.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(ByVal e As ChildChangedEventArgs)
        If e.PropertyChangedArgs IsNot Nothing Then
            If e.PropertyChangedArgs.PropertyName.Equals("TempPresented") Then
                Me.LoadProperty(_TempPresentedProperty, IsPresented)
            End If
        End If
        MyBase.OnChildChanged(e)

    End Sub

End Class
End Namespace
