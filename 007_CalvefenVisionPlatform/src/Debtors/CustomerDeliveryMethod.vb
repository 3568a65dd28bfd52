Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common

Namespace Debtors
''' <summary>
''' One delivery method a customer may use, with its priority. It is a child of
''' CustomerDeliveryMethodList and is loaded and saved only through that list.
''' </summary>
<Serializable()> Public Class CustomerDeliveryMethod
  Inherits CalvefenGeneralBusinessBase(Of CustomerDeliveryMethod)
  Implements ICloneAsNew

#Region "Data Access"

#Region "Properties"
#Region "Declarations"
  '' Inherited: Id
  Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
  Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Customer)
  Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)
  Private Shared ReadOnly _DeliveryMethodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DeliveryMethod)

  Private Shared _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)
#End Region

#Region "Shared Constructors"
  Public Overrides ReadOnly Property Id() As Integer
    Get
      Return GetProperty(_IdProperty)
    End Get
  End Property

  Public Property Customer() As Integer
    Get
      Return GetProperty(_CustomerProperty)
    End Get
    Set(value As Integer)
      SetProperty(_CustomerProperty, value)
    End Set
  End Property

  <StringLength(25)>
  Public Property AccountNumber() As String
    Get
      Return GetProperty(_AccountNumberProperty)
    End Get
    Set(value As String)
      SetProperty(_AccountNumberProperty, value)
    End Set
  End Property

  <Required()>
  Public Property DeliveryMethod() As Integer
    Get
      Return GetProperty(_DeliveryMethodProperty)
    End Get
    Set(value As Integer)
      SetProperty(_DeliveryMethodProperty, value)
    End Set
  End Property

  <PositiveRange()>
  Public Property Priority() As Integer
    Get
      Return GetProperty(_PriorityProperty)
    End Get
    Set(value As Integer)
      SetProperty(_PriorityProperty, value)
    End Set
  End Property

#End Region

#Region "Clone"

  ''' <summary>
  ''' Marking the clone new with a fresh Id means it is saved as its own row. It is not matched by
  ''' Id to the row it was copied from.
  ''' </summary>
  Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
    MarkNew()
    LoadProperty(_IdProperty, GetNextId())
  End Sub

#End Region

#Region "Framework/Base Overrides"

  ''' <summary>
  ''' Provide an override to setting the field validity
  ''' </summary>
  ''' <param name="propertyName"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
    ' The delivery method can only be set while the record is new. After that, only the account
    ' number and priority can change.
    If propertyName.Equals(_DeliveryMethodProperty.Name) Then
      Return IsNew
    End If

    Return MyBase.CanWriteProperty(propertyName)
  End Function

  Protected Overrides Sub AddBusinessRules()
    MyBase.AddBusinessRules()

    ' In CSLA, rules with lower priority numbers run first. So RenumberPriority (1) shifts
    ' clashing items before UniquePriority (2) checks for clashes.
    ValidationRules.AddRule(Of CustomerDeliveryMethod)(AddressOf ValidCustomerDeliveryMethod, _DeliveryMethodProperty, 1)
    ValidationRules.AddRule(Of CustomerDeliveryMethod)(AddressOf CheckDuplicates, _DeliveryMethodProperty, 1)
    ValidationRules.AddRule(Of CustomerDeliveryMethod)(AddressOf UniquePriority, _PriorityProperty, 2)
    ValidationRules.AddRule(Of CustomerDeliveryMethod)(AddressOf RenumberPriority, _PriorityProperty, 1)
  End Sub

  Public Shared Function ValidCustomerDeliveryMethod(target As CustomerDeliveryMethod, e As Csla.Validation.RuleArgs) As Boolean
    ' Fails unless the chosen delivery method is marked active for customers.
    If Not DeliveryMethodDetailInfo.GetObject(target.DeliveryMethod).CustomerActive Then
      e.Description = "Requires a valid delivery method marked active for customers."
      Return False
    End If

    Return True
  End Function

  Private Shared Function CheckDuplicates(target As CustomerDeliveryMethod, e As Csla.Validation.RuleArgs) As Boolean
    ' Without a parent list there is nothing to compare against, so the rule passes.
    If target.Parent Is Nothing Then
      Return True
    End If

    'First check within the list to detect any typing errors
    Dim pl = CType(target.Parent, CustomerDeliveryMethodList)
    ' Items are compared by Id, so an item never clashes with itself.
    If pl.Any(Function(p) p.DeliveryMethod = target.DeliveryMethod AndAlso p.Id <> target.Id) Then
      e.Description = "Duplicate delivery methods are not allowed"
      Return False
    End If

    Dim params As New Dictionary(Of String, Object)
    params.Add("@DeliveryMethodId", target.DeliveryMethod)
    params.Add("@CustomerId", CType(target.Parent, CustomerDeliveryMethodList).RootParent.Id)
    params.Add("@CustomerDeliveryMethodId", target.Id)
    ' Rows already saved for this customer count too, excluding this record's own Id. A row
    ' removed from the list but not yet deleted still counts.
    If ScalarCommand.RecordExists( _
    String.Format("SELECT NULL FROM {0} DM WHERE {1} = @DeliveryMethodId  AND {2} = @CustomerId AND {3} <> @CustomerDeliveryMethodId", _
                   "[dr].[CustomerDeliveryMethod]", "DeliveryMethodId", "CustomerId", "CustomerDeliveryMethodId"), params) Then
      e.Description = "Duplicate delivery methods are not allowed"
      Return False
    End If

    Return True
  End Function

  Private Shared Function RenumberPriority(target As CustomerDeliveryMethod, e As Csla.Validation.RuleArgs) As Boolean
    Dim pl = TryCast(target.Parent, CustomerDeliveryMethodList)
    If pl IsNot Nothing Then
      ' Priority 0 means unset. The item goes after the highest priority in the list, e.g.
      ' priorities 1, 2, 5 give 6. If the new item is the only one, Max is 0, which gives 1.
      If target.Priority = 0 Then
        target.Priority = (From obj In pl Select obj.Priority).Max + 1
      Else
        ' Renumbering only happens when another item has the same priority. Every other item at or
        ' above it moves up one, e.g. putting a new item at 2 into 1, 2, 3 gives the others 1, 3,
        ' 4.
        If (From obj As CustomerDeliveryMethod In pl Where obj.Priority = target.Priority).Count > 1 Then
          For Each item In (From obj As CustomerDeliveryMethod In pl Where obj.Id <> target.Id And obj.Priority >= target.Priority)
            ' Changes made while bypassing property checks don't run the rules on the shifted
            ' items, so the shift doesn't cascade. MarkDirty makes sure those items are saved.
            Using item.BypassPropertyChecks
              item.Priority += 1

              item.MarkDirty(True)
            End Using
          Next
        End If
      End If
    End If
    Return True
  End Function

  Private Shared Function UniquePriority(target As CustomerDeliveryMethod, e As Csla.Validation.RuleArgs) As Boolean
    Dim pl = TryCast(target.Parent, CustomerDeliveryMethodList)
    If pl IsNot Nothing Then
      ' Any clash still left after renumbering is reported here.
      If pl.FirstOrDefault(Function(p) p.Priority.Equals(target.Priority) AndAlso Not p.Id.Equals(target.Id)) IsNot Nothing Then
        e.Description = "Duplicate priorities are not allowed"
        Return False
      End If
    End If
    Return True
  End Function

#End Region

#End Region


#Region "Constructors"

  Private Sub New()
    ' As a child it has no save of its own. The parent list inserts, updates and deletes it.
    MarkAsChild()
    ' require use of factory methods
  End Sub

#End Region


#Region "Factory Interface"

#Region "Factory Methods"

  Friend Shared Function GetObject( _
      ByVal dr As ExtendedSafeDataReader) As CustomerDeliveryMethod
    Return DataPortal.FetchChild(Of CustomerDeliveryMethod)(dr)
  End Function

  ''' <summary>
  ''' Get the factory to create a object.
  ''' Create use only
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend Shared Function GetObject() As CustomerDeliveryMethod
    Return DataPortal.CreateChild(Of CustomerDeliveryMethod)()
  End Function

#End Region


#Region "Data Access"

  ''' <summary>
  ''' The temporary Id lets Id-based comparisons tell new items apart. Priority 0 makes
  ''' RenumberPriority place the item last.
  ''' </summary>
  Protected Overrides Sub Child_Create()
    LoadProperty(_IdProperty, GetNextId())
    LoadProperty(_PriorityProperty, 0)

    MyBase.Child_Create()
  End Sub

  Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
    With edr
      LoadProperty(_IdProperty, .GetInteger("CustomerDeliveryMethodId"))
      LoadProperty(_CustomerProperty, .GetInteger("CustomerId"))
      LoadProperty(_AccountNumberProperty, .GetString("AccountNumber"))
      LoadProperty(_DeliveryMethodProperty, .GetInteger("DeliveryMethodId"))
      LoadProperty(_PriorityProperty, .GetInteger("Priority"))

      ' Only the Customer rules are checked on load. The delivery method and priority rules run
      ' when those properties change.
      ValidationRules.CheckRules(_CustomerProperty)
    End With
  End Sub

  Private Sub Child_Insert(ByVal parentId As Integer)
    ' Insert and update both use the merge procedure. parentId is the owning customer's Id, passed
    ' down by the list.
    DoInsertUpdate(parentId)
  End Sub

  Private Sub Child_Update(ByVal parentId As Integer)
    DoInsertUpdate(parentId)
  End Sub

  Private Sub Child_DeleteSelf(ByVal ParentId As Integer)

    '  Declare an SQL context object to get the transaction coordinator from the factory.
    '  When called from the server this will pick up the ambient context; when called
    '  from the client a client-side proxy object to the transaction coordinator will
    '  be returned.
    '  

    Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
      '  Use a data access command object to encapsulate the data access action
      '  and its mapping of parameters.

      Using command = ctx.Connection.CreateCommand()
        command.CommandType = CommandType.StoredProcedure
        command.CommandText = "[dr].[deleteCustomerDeliveryMethod]"

        '  Associate parameters from our business object with query parameters.
        '  Normally, this would be all of the object's properties that were marked
        '  as stored values. For architectural reasons, the Id field is handled
        '  explicitly here.
        command.Parameters.AddWithValue("@CustomerDeliveryMethodId", ReadProperty(_IdProperty))

        '  Use the context as we call the DAL to delete itemData.
        '  The transaction will be automatically flowed across all
        '  DAL operations called like this.
        '  

        command.ExecuteNonQuery()
      End Using
    End Using

  End Sub

  Private Sub DoInsertUpdate(ByVal ParentId As Integer)
    '  Declare an SQL context object that will get the transaction coordinator from the factory.
    '  When called from the server this will pick up the ambient context; when called
    '  from the client a client-side proxy object to the transaction coordinator will
    '  be returned.
    '  

    Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
      '  Use a data access command object to encapsulate the data access action
      '  and its mapping of parameters.

      Using command = ctx.Connection.CreateCommand()
        command.CommandType = CommandType.StoredProcedure
        command.CommandText = "[dr].[mergeCustomerDeliveryMethod]"

        '  Note that for inserts we will retrieve the Id  value
        '  from the stored procedure as an output parameter.
        '  

        Dim paramid As New SqlClient.SqlParameter("@CustomerDeliveryMethodId", SqlDbType.Int)
        ' Sends the current Id, which is temporary for new items, and reads back the Id that was
        ' stored.
        paramid.Direction = ParameterDirection.InputOutput
        paramid.Value = Id
        ' Property reads inside this block skip authorization checks.
        Using BypassPropertyChecks

          '  Associate parameters from our business object with query parameters.
          '  Normally, this would be all of the object's properties that were marked
          '  as stored values. For architectural reasons, the Id field is handled
          '  explicitly here.

          With command
            .Parameters.Add(paramid)
            ' The parent's Id is saved here, not the Customer property.
            .Parameters.AddWithValue("@CustomerId", ParentId)
            .Parameters.AddWithValue("@AccountNumber", AccountNumber)
            .Parameters.AddWithValue("@DeliveryMethodId", DeliveryMethod)
            .Parameters.AddWithValue("@Priority", Priority)

            '  Use the command object to insert the itemData.
            '  The transaction will be automatically flowed across all
            '  DAL operations called like this.
            .ExecuteNonQuery()
          End With

          '  Get the (possibly) autoassigned PK from the output parameter
          '  and use it to update our business object.
          '  

          LoadProperty(_IdProperty, Convert.ToInt32(paramid.Value))
        End Using
      End Using
    End Using
  End Sub

#End Region

#End Region

#End Region

End Class
End Namespace
