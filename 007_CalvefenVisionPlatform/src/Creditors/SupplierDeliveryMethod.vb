' Holds one delivery method assigned to a supplier, with an account number and a priority, as a
' CSLA child object kept in a SupplierDeliveryMethodList. Validation rules check that the delivery
' method is active for suppliers and is not repeated, either among sibling items or in the
' supplier's stored rows. Priorities are renumbered across the siblings and then checked for
' uniqueness. Instances are created or fetched through the data portal by the list, and saved
' through a merge stored procedure that returns the stored id. The delivery method can only be
' changed while the object is new.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors
<Serializable()> _
Public Class SupplierDeliveryMethod
    Inherits CalvefenGeneralBusinessBase(Of SupplierDeliveryMethod)
    Implements ICloneAsNew

#Region " Business Methods "

    ''' <summary>
    ''' Id cannot be set from outside. Child_Create and CloneAsNew set it from GetNextId, and
    ''' DoInsertUpdate replaces it with the value the merge procedure returns.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ''' <summary>
    ''' Gets the unique object id.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Supplier)
    ''' <summary>
    ''' Gets or sets the Supplier.
    ''' </summary>
    Public Property Supplier() As Integer
        Get
            Return GetProperty(_SupplierProperty)
        End Get
        Set(value As Integer)
            SetProperty(_SupplierProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)
    ''' <summary>
    ''' Gets or sets the AccNumb.
    ''' </summary>
    <StringLength(25)> _
    Public Property AccountNumber() As String
        Get
            Return GetProperty(_AccountNumberProperty)
        End Get
        Set(value As String)
            SetProperty(_AccountNumberProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Editable only while IsNew, because CanWriteProperty locks it once the object is fetched or
    ''' saved.
    ''' </summary>
    Private Shared ReadOnly _DeliveryMethodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DeliveryMethod)
    ''' <summary>
    ''' Gets or sets the DeliveryMethod.
    ''' </summary>
    <Required()> _
    Public Property DeliveryMethod() As Integer
        Get
            Return GetProperty(_DeliveryMethodProperty)
        End Get
        Set(value As Integer)
            SetProperty(_DeliveryMethodProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' A priority of 0 means unassigned: RenumberPriority replaces it with one more than the
    ''' highest priority in the parent list.
    ''' </summary>
    Private Shared _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)
    <PositiveRange()> _
    Public Property Priority() As Integer
        Get
            Return GetProperty(_PriorityProperty)
        End Get
        Set(value As Integer)
            SetProperty(_PriorityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Marking the copy new and giving it a fresh id stops it sharing the source's id. It also
    ''' makes DeliveryMethod writable again.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
        MarkNew()
        LoadProperty(_IdProperty, GetNextId)
    End Sub

    ''' <summary>
    ''' Override Editing of Properties Based on Object Editing Rules
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        ' Returns IsNew only for DeliveryMethod, so editing that property of a loaded or saved
        ' item is refused. Every other property falls through to the base checks.
        If propertyName.Equals(_DeliveryMethodProperty.Name) Then
            Return IsNew
        End If
        Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' Handle Broken Business Rules
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Both delivery method rules use priority 1. A failure sets e.Description, which is then
        ' shown as the broken rule.
        ValidationRules.AddRule(AddressOf ValidSupplierDeliveryMethod, _DeliveryMethodProperty, 1)
        ValidationRules.AddRule(AddressOf CheckDuplicates, _DeliveryMethodProperty, 1)
        ValidationRules.AddRule(AddressOf UniquePriority, _PriorityProperty, 2)
        ' This is registered after UniquePriority but has the lower priority value, so CSLA runs
        ' it first. A zero or clashing priority is renumbered before uniqueness is checked.
        ValidationRules.AddRule(AddressOf RenumberPriority, _PriorityProperty, 1)

    End Sub

    Public Shared Function ValidSupplierDeliveryMethod(target As SupplierDeliveryMethod, e As Csla.Validation.RuleArgs) As Boolean

        Dim deliveryMethodDetail As DeliveryMethodDetailInfo = DeliveryMethodDetailInfo.GetObject(target.DeliveryMethod)
        ' Passes only when the looked-up delivery method detail is flagged SupplierActive.
        If Not deliveryMethodDetail.SupplierActive Then
            e.Description = "Requires a valid delivery method marked active for suppliers."
            Return False
        End If

        Return True

    End Function

    Private Shared Function CheckDuplicates(target As SupplierDeliveryMethod, e As Csla.Validation.RuleArgs) As Boolean

        ' An item with no parent has no siblings or supplier id to compare against, so it passes.
        ' AddNewCore adds the item to the list before calling CheckRules, so the check does run
        ' with a parent.
        If target.Parent Is Nothing Then Return True   'New Item being added to list for the first time

        Dim parentList As SupplierDeliveryMethodList = DirectCast(target.Parent, SupplierDeliveryMethodList)
        ' Matching is by Id, so the item never conflicts with itself. When two items share a
        ' delivery method, each one fails.
        If parentList.Any(Function(pl) pl.DeliveryMethod = target.DeliveryMethod AndAlso pl.Id <> target.Id) Then
            e.Description = "Duplicate delivery methods are not allowed"
            Return False
        End If

        ' Second check, against stored rows for the same supplier, leaving out this item's own row
        ' by id. A row removed from the list but not yet deleted in the database still counts as a
        ' duplicate.
        Dim parameters = New Dictionary(Of String, Object)
        parameters.Add("@DeliveryMethodId", target.DeliveryMethod)
        parameters.Add("@SupplierId", DirectCast(target.Parent, SupplierDeliveryMethodList).RootParent.Id)
        parameters.Add("@SupplierDeliveryMethodId", target.Id)

        ' The table and column names are fixed literals, and all values go in as parameters.
        Dim sqlCmd = String.Format("SELECT NULL FROM {0} DM WHERE {1} = @DeliveryMethodId " & _
                                   " AND {2} = @SupplierId AND {3} <> @SupplierDeliveryMethodId", _
                                    New Object() {"[cr].[SupplierDeliveryMethod]", _
                                                    "DeliveryMethodId", _
                                                    "SupplierId", _
                                                    "SupplierDeliveryMethodId"})


        If ScalarCommand.RecordExists(sqlCmd, parameters) Then
            e.Description = "Duplicate delivery methods are not allowed"
            Return False
        End If

        Return True

    End Function

    Private Shared Function RenumberPriority(target As SupplierDeliveryMethod, e As Csla.Validation.RuleArgs) As Boolean

        ' Example: siblings have priorities 1, 2 and 3, and the new item has 0, so it becomes 4.
        ' If an item is set to 2 while another holds 2, the count is 2. Every other item at 2 or
        ' above then moves up one, giving 1, 2 (target), 3, 4.
        Dim parentList As SupplierDeliveryMethodList = TryCast(target.Parent, SupplierDeliveryMethodList)
        If parentList IsNot Nothing Then
            If target.Priority = 0 Then
                ' The target is already in the list with priority 0, so Max is at least 0 and the
                ' result is at least 1. This goes through the property setter, unlike the sibling
                ' updates below.
                target.Priority = parentList.Max(Function(obj) obj.Priority) + 1
            ElseIf parentList.Where(Function(obj) obj.Priority = target.Priority).Count > 1 Then
                'check to see whether the other items need to be re-numbered
                For Each sdm In parentList.Where(Function(obj) obj.Id <> target.Id AndAlso obj.Priority >= target.Priority)
                    ' BypassPropertyChecks lets siblings change without running their own rules,
                    ' which would otherwise renumber again. MarkDirty makes sure each shifted
                    ' sibling is saved.
                    Using (sdm.BypassPropertyChecks)
                        sdm.Priority += 1
                        sdm.MarkDirty()
                    End Using
                Next
            End If
        End If
        Return True

    End Function

    Private Shared Function UniquePriority(target As SupplierDeliveryMethod, e As Csla.Validation.RuleArgs) As Boolean
        Dim parentList As SupplierDeliveryMethodList = TryCast(target.Parent, SupplierDeliveryMethodList)
        If parentList IsNot Nothing Then
            ' Fails when any other item, by Id, has the same priority. Without a parent list the
            ' rule passes.
            If parentList.FirstOrDefault(Function(p) p.Priority.Equals(target.Priority) AndAlso Not p.Id.Equals(target.Id)) IsNot Nothing Then
                e.Description = "Duplicate priorities are not allowed"
                Return False
            End If
        End If
        Return True
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so instances come only through the data portal calls below.
    ''' </summary>
    Private Sub New()
        ' Require use of factory methods
        DisableIEditableObject = True
    End Sub
#End Region

#Region " Data Access "

    ''' <summary>
    ''' Builds an item from the reader's current row. The list's Child_Fetch calls this once per
    ''' row.
    ''' </summary>
    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As SupplierDeliveryMethod
        Return DataPortal.FetchChild(Of SupplierDeliveryMethod)(dr)
    End Function

    Friend Shared Function GetObject() As SupplierDeliveryMethod
        Return DataPortal.CreateChild(Of SupplierDeliveryMethod)()
    End Function

    ''' <summary>
    ''' Priority starts at 0 so RenumberPriority assigns the next number when rules run. The saved
    ''' SupplierId comes from the parentId argument, not from the Supplier property.
    ''' </summary>
    Protected Overrides Sub Child_Create()
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_PriorityProperty, 0)
        LoadProperty(_SupplierProperty, 0)
        MyBase.Child_Create()
    End Sub

    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
        With edr
            LoadProperty(_IdProperty, .GetInteger("SupplierDeliveryMethodId"))
            LoadProperty(_SupplierProperty, .GetInteger("SupplierId"))
            LoadProperty(_AccountNumberProperty, .GetString("AccountNumber"))
            LoadProperty(_DeliveryMethodProperty, .GetInteger("DeliveryMethodId"))
            LoadProperty(_PriorityProperty, .GetInteger("Priority"))
            ' Only rules on Supplier run here. The delivery method and priority rules do not run
            ' on fetch, so loaded rows are not checked against siblings or the database.
            ValidationRules.CheckRules(_SupplierProperty)
        End With
    End Sub

    ''' <summary>
    ''' Insert and update share one merge procedure. parentId is the supplier id the list passes
    ''' down from its Child_Update.
    ''' </summary>
    Private Sub Child_Insert(parentId As Integer)
        DoInsertUpdate(parentId)
    End Sub

    Private Sub Child_Update(parentId As Integer)
        DoInsertUpdate(parentId)
    End Sub
    ''' <summary>
    ''' The row is removed by this item's id alone, and ParentId is not used.
    ''' </summary>
    Private Sub Child_DeleteSelf(ParentId As Integer)
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmg = ctx.Connection.CreateCommand()
                cmg.CommandType = CommandType.StoredProcedure
                cmg.CommandText = "[cr].[deleteSupplierDeliveryMethod]"
                cmg.Parameters.AddWithValue("@SupplierDeliveryMethodId", ReadProperty(_IdProperty))
                cmg.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate(ParentId As Integer)

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmg = ctx.Connection.CreateCommand()
                cmg.CommandType = CommandType.StoredProcedure
                cmg.CommandText = "[cr].[mergeSupplierDeliveryMethod]"

                ' InputOutput sends the current id (from GetNextId for a new item) and reads back
                ' the id the procedure sets, which then replaces Id.
                Dim idParam = New SqlParameter("@SupplierDeliveryMethodId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Me.Id}
                Using BypassPropertyChecks
                    With cmg
                        .Parameters.Add(idParam)
                        .Parameters.AddWithValue("@SupplierId", ParentId)
                        .Parameters.AddWithValue("@AccountNumber", Me.AccountNumber)
                        .Parameters.AddWithValue("@DeliveryMethodId", Me.DeliveryMethod)
                        .Parameters.AddWithValue("@Priority", Me.Priority)
                        .ExecuteNonQuery()
                        ' LoadProperty stores the returned id without running rules or marking the
                        ' object dirty.
                        LoadProperty(_IdProperty, Convert.ToInt32(idParam.Value))
                    End With
                End Using
            End Using
        End Using

    End Sub

#End Region

End Class
End Namespace
