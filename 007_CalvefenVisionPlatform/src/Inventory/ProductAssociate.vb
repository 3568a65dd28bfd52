' Represents one associate product linked to a base product, kept as a child item inside a
' ProductAssociateList. The list hands each reader row to GetObject, which loads the fields
' through Child_Fetch. New items come from Child_Create with a fresh Id and priority 0. Product
' rules reject the base product itself and duplicates, checked both in memory and against
' [ic].[ProductAssociate]. Priority rules shift siblings to keep priorities distinct. Inserts and
' updates share one merge stored procedure, which hands back the stored Id.
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Core
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Csla
Imports RuleArgs = Csla.Validation.RuleArgs
Imports RuleSeverity = Csla.Validation.RuleSeverity

Namespace Inventory

    <Serializable()> _
Public Class ProductAssociate
    Inherits CalvefenGeneralBusinessBase(Of ProductAssociate)
    Implements ICloneAsNew

#Region "Properties"

    ''' <summary>
    ''' Id has no setter; it changes only through LoadProperty in Child_Create, CloneAsNew,
    ''' Child_Fetch and DoInsertUpdate.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' A Priority of 0 means no slot has been chosen yet, and RenumberPriority replaces it with the
    ''' next free number.
    ''' </summary>
    Private Shared _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)
    <PositiveRange()>
    Public Property Priority() As Integer
        Get
            Return GetProperty(_PriorityProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_PriorityProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Product)
    <Required()>
    Public Property Product() As Integer
        Get
            Return GetProperty(_ProductProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_ProductProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
    Public Property Notes() As String
        Get
            Return GetProperty(_NotesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_NotesProperty, value)
        End Set
    End Property

#End Region

#Region "ICloneAsNew"

    ''' <summary>
    ''' Marking the copy new and giving it a fresh Id means it no longer shares an Id with its
    ''' source. The duplicate and priority rules rely on Id to tell an item apart from its siblings.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
        Me.MarkNew()
        LoadProperty(_IdProperty, GetNextId())
    End Sub

#End Region

#Region "Business Rules"

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

        ' Product can be written only while the object is new, so a saved or fetched associate
        ' keeps its associate product.
        If propertyName.Equals(_ProductProperty.Name) Then Return IsNew
        Return MyBase.CanWriteProperty(propertyName)

    End Function

    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()
        ' CSLA runs rules in ascending priority, so this -5 rule runs ahead of the other Product
        ' rules at 0, 1 and 2.
        ValidationRules.AddRule(AddressOf CommonRules.IgnoreRulesWhenNotDirty, _ProductProperty, -5)
        ValidationRules.AddRule(Of ProductAssociate)(AddressOf CheckSameAsParent, _ProductProperty)
        ValidationRules.AddRule(Of ProductAssociate)(AddressOf CheckDuplicates, _ProductProperty, 1)
        ValidationRules.AddRule(Of ProductAssociate)(AddressOf CommonRules.ValidProduct, _ProductProperty, 2)
        ' At priority 1 this runs after RenumberPriority (priority 0), so siblings are already
        ' shifted. For example, if a sibling holds 2 and the target is set to 2, the sibling moves
        ' to 3 before the uniqueness check runs.
        ValidationRules.AddRule(Of ProductAssociate)(AddressOf UniquePriority, _PriorityProperty, 1)
        ValidationRules.AddRule(Of ProductAssociate)(AddressOf RenumberPriority, _PriorityProperty)

    End Sub

    ''' <summary>
    ''' Passes when the item has no list or the list has no owning Product. Otherwise it fails when
    ''' Product equals the base product's Id, for example when both are 42.
    ''' </summary>
    Private Shared Function CheckSameAsParent(ByVal target As ProductAssociate, ByVal e As RuleArgs) As Boolean

        If target.Parent Is Nothing Then Return True
        Dim associates As ProductAssociateList = TryCast(target.Parent, ProductAssociateList)
        If associates IsNot Nothing AndAlso associates.RootParent IsNot Nothing AndAlso associates.RootParent.Id = target.Product Then
            e.Description = "Associate product cannot be the same as the base product"
            e.Severity = RuleSeverity.Error
            Return False
        End If
        Return True

    End Function

    Private Shared Function CheckDuplicates(ByVal target As ProductAssociate, ByVal e As RuleArgs) As Boolean
        If target.Parent Is Nothing Then Return True
        ' Past the Nothing check, the parent is expected to be a ProductAssociateList.
        Dim associates As ProductAssociateList = DirectCast(target.Parent, Calvefen.Vision.Platform.Inventory.ProductAssociateList)
        ' The Id comparison keeps the target from matching itself, so only other items holding the
        ' same Product count as duplicates.
        If associates.Any(Function(pl) pl.Product = target.Product AndAlso pl.Id <> target.Id) Then
            e.Description = "Duplicate associate product is not allowed"
            Return False
        End If
        ' Without an owning Product there is no base Id to query with, so only the in-memory check
        ' applies.
        If associates.RootParent Is Nothing Then Return True
        Dim parameters As New Dictionary(Of String, Object)
        parameters.Add("@AssociateProductId", target.Product)
        parameters.Add("@ProductId", DirectCast(target.Parent(), ProductAssociateList).RootParent.Id)
        parameters.Add("@ProductAssociateId", target.Id)
        ' Looks for a stored row with the same base product and associate product but a different
        ' ProductAssociateId, which means another saved association already exists.
        If ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} PA WHERE {1} = @AssociateProductId " & _
                                                    " AND {2} = @ProductId " & _
                                                    " AND {3} <> @ProductAssociateId", _
                                                    New Object() {"[ic].[ProductAssociate]",
                                                    "AssociateProductId", "ProductId", "ProductAssociateId"}), parameters) Then
            e.Description = "Duplicate associate product Is Not allowed"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Gives a warning, not an error, when no [ic].[Product] row with this Id has IsActive = 1.
    ''' </summary>
    Private Shared Function CheckProductActive(ByVal target As ProductAssociate, ByVal e As RuleArgs) As Boolean

        Dim parameters As New Dictionary(Of String, Object)
        parameters.Add("@IsActive", 1)
        parameters.Add("@ProductId", target.Product)
        If Not (ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} PA WHERE {1} = @IsActive " & _
                                                    " And {2} = @ProductId", _
                                                    "[ic].[Product]", "IsActive", "ProductId"), parameters)) Then
            e.Severity = RuleSeverity.Warning
            e.Description = "Product Is Not active"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Always returns True and works only through side effects. If the target has priority 0, it
    ''' takes the highest priority in the list plus one: with siblings at 1, 2 and 3, it gets 4. If
    ''' another item shares the target's priority, every other item at or above that priority moves
    ''' up by one: with items at 1, 2 and 3 and the target set to 2, the old 2 becomes 3 and the old
    ''' 3 becomes 4.
    ''' </summary>
    Private Shared Function RenumberPriority(ByVal target As Calvefen.Vision.Platform.Inventory.ProductAssociate, ByVal e As RuleArgs) As Boolean
        Dim associates As ProductAssociateList = TryCast(target.Parent, ProductAssociateList)
        If associates IsNot Nothing Then
            If target.Priority = 0 Then
                ' The target is in the list with priority 0, so in a list holding only the target,
                ' Max is 0 and the result is 1. This assignment goes through the setter, so the
                ' Priority rules run again with the new value.
                target.Priority = associates.Max(Function(obj) obj.Priority) + 1
            Else
                If associates.Where(Function(obj) obj.Priority = target.Priority).Count > 1 Then
                    For Each obj As ProductAssociate In associates.Where(Function(a) a.Id <> target.Id And a.Priority >= target.Priority)
                        ' Bypassing property checks stops each bumped sibling from running its own
                        ' Priority rules and cascading further. MarkDirty(True) flags the sibling
                        ' for saving without raising change events.
                        Using obj.BypassPropertyChecks
                            obj.Priority += 1
                            obj.MarkDirty(True)
                        End Using
                    Next
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fails when any other item, told apart by Id, holds the same priority. Items outside a list
    ''' always pass.
    ''' </summary>
    Private Shared Function UniquePriority(ByVal target As ProductAssociate, ByVal e As RuleArgs) As Boolean

        Dim associates As ProductAssociateList = TryCast(target.Parent, ProductAssociateList)
        If associates IsNot Nothing Then
            If associates.FirstOrDefault(Function(p) p.Priority.Equals(target.Priority) AndAlso Not p.Id.Equals(target.Id)) IsNot Nothing Then
                e.Description = "Duplicate priorities are not allowed"
                Return False
            End If
        End If
        Return True
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Turns off the IEditableObject handling that data binding would otherwise trigger on this
    ''' child.
    ''' </summary>
    Private Sub New()
        ' Require use of factory methods
        DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' Goes through the data portal to Child_Fetch using the reader's current row; the caller
    ''' advances the reader.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductAssociate
        Return DataPortal.FetchChild(Of ProductAssociate)(New Object() {dr})
    End Function

    Friend Shared Function GetObject() As ProductAssociate
        Return DataPortal.CreateChild(Of ProductAssociate)()
    End Function

    ''' <summary>
    ''' Priority starts at 0 so that RenumberPriority can assign the next slot once the item is in a
    ''' list and its rules are checked.
    ''' </summary>
    Protected Overrides Sub Child_Create()
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_PriorityProperty, 0)
        MyBase.Child_Create()
    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With (edr)
            LoadProperty(_IdProperty, .GetInteger("ProductAssociateId"))
            LoadProperty(_ProductProperty, .GetInteger("AssociateProductId"))
            LoadProperty(_NotesProperty, .GetString("Notes"))
            LoadProperty(_PriorityProperty, .GetInteger("Priority"))
            ' Only the Product rules run on load, so fetching never renumbers stored priorities.
            ' The list adds the item only after this returns, so rules that read Parent return
            ' early here.
            ValidationRules.CheckRules(_ProductProperty)
        End With
    End Sub

    ''' <summary>
    ''' Insert and update both use the merge procedure. parentId is the base product's Id, which the
    ''' list supplies.
    ''' </summary>
    Private Sub Child_Insert(ByVal parentId As Integer)
        DoInsertUpdate(parentId)
    End Sub

    Private Sub Child_Update(ByVal parentId As Integer)
        DoInsertUpdate(parentId)
    End Sub

    ''' <summary>
    ''' The row is removed by ProductAssociateId alone.
    ''' </summary>
    Private Sub Child_DeleteSelf(ByVal ParentId As Integer)

        Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command As SqlClient.SqlCommand = cm.Connection.CreateCommand
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = "[ic].[deleteProductAssociate]"
                command.Parameters.AddWithValue("@ProductAssociateId", ReadProperty(_IdProperty))
                command.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    Private Sub DoInsertUpdate(ByVal ParentId As Integer)

        Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command As SqlClient.SqlCommand = cm.Connection.CreateCommand
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = "[ic].[mergeProductAssociate]"
                Dim idParam As New SqlClient.SqlParameter("@ProductAssociateId", SqlDbType.Int)
                ' InputOutput sends the current Id to the procedure and lets it return the stored
                ' Id, which is loaded once the command has run.
                idParam.Direction = ParameterDirection.InputOutput
                idParam.Value = Me.Id
                Using BypassPropertyChecks
                    With command
                        .Parameters.Add(idParam)
                        .Parameters.AddWithValue("@ProductId", ParentId)
                        .Parameters.AddWithValue("@AssociateProductId", Me.Product)
                        .Parameters.AddWithValue("@Notes", Me.Notes)
                        .Parameters.AddWithValue("@Priority", Me.Priority)
                        .ExecuteNonQuery()
                        ' Keeping the returned Id lets later updates and deletes address the same
                        ' row.
                        LoadProperty(_IdProperty, Convert.ToInt32(idParam.Value))
                    End With
                End Using
            End Using
        End Using
    End Sub

#End Region


    End Class

End Namespace
