' Represents one link between a sale and another CRM record, such as a lead, an opportunity or a
' transaction, as a CSLA child object held in a SaleLinkList. New links are built by
' GetObject(ObjectId, ObjectType), whose Child_Create looks the record up through getLinkInfo.
' Existing links come from a reader row that the list passes to GetObject(edr). The linked
' record's id and type are kept in ParentId and ParentType, while the owning list's ParentId holds
' the sale id, and the validation rule compares the two. Inserts and updates both save through
' mergeSaleLink, and deletion goes through deleteSaleLink.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Interfaces
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Security

Namespace ContactManagement

  <Serializable()>
  Public Class SaleLink
    Inherits CalvefenBusinessBase(Of SaleLink)
    Implements ICRMLink

#Region " Properties "

    ''' <summary>
    ''' Represents the Id of the <see cref="SaleLink"/> item.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    ''' <summary>
    ''' Represents the id of the <see cref="Lead"/> or <see cref="ContactManagement.Opportunity"/> that the related item is linked to.
    ''' </summary>
    Public ReadOnly Property ParentId As Integer Implements ICRMLink.ParentId
      Get
        Return GetProperty(_ParentIdProperty)
      End Get
    End Property
    Private Shared ReadOnly _ParentIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentId)

    ''' <summary>
    ''' Represents the full type name of the <see cref="Lead"/> or <see cref="ContactManagement.Opportunity"/> that the related item is linked to.
    ''' </summary>
    Public ReadOnly Property ParentType As Type Implements ICRMLink.ParentType
      Get
        Return GetProperty(_ParentTypeProperty)
      End Get
    End Property
    ''' <summary>
    ''' Set from the Type passed to Child_Create, or resolved from ParentTypeFullName in
    ''' Child_Fetch; CanEdit, CanAccess, the self-link rule and DoInsertUpdate all read it.
    ''' </summary>
    Private Shared ReadOnly _ParentTypeProperty As PropertyInfo(Of Type) = RegisterProperty(Of Type)(Function(c) c.ParentType)

    ''' <summary>
    ''' Represents the friendly name of the object type being linked.
    ''' </summary>
    Public ReadOnly Property ObjectTypeName As String Implements ICRMLink.ObjectTypeName
      Get
        ' Prefers the object type. When ObjectType equals None, the transaction type's friendly
        ' name is used instead, and that name is empty when no transaction type was loaded. The
        ' loaders set one or the other from each row, never both.
        Return If(ObjectType <> ObjectType.None, _
                  ObjectType.ToString("g").ToFriendlyName,
                  TransactionTypeName)
      End Get
    End Property

    Public ReadOnly Property ObjectType As ObjectType Implements ICRMLink.ObjectType
      Get
        Return GetProperty(_ObjectTypeProperty)
      End Get
    End Property
    Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of Platform.Core.Enumerations.ObjectType) = RegisterProperty(Of Platform.Core.Enumerations.ObjectType)(Function(c) c.ObjectType)

    ''' <summary>
    ''' Registered so the self-link rule has a property to attach to; ObjectTypeName computes its
    ''' value and never reads this field.
    ''' </summary>
    Private Shared ReadOnly _ObjectTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.ObjectTypeName)

    Public ReadOnly Property TransactionType As Core.Enumerations.TransactionType? Implements ICRMLink.TransactionType
      Get
        Return GetProperty(_TransactionTypeProperty)
      End Get
    End Property
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType?) = RegisterProperty(Of TransactionType?)(Function(c) c.TransactionType)

    Public ReadOnly Property TransactionTypeName As String Implements ICRMLink.TransactionTypeName
      Get
        ' The g format yields the enum member's name, which is then passed through ToFriendlyName
        ' for display.
        Return If(TransactionType Is Nothing,
                  String.Empty,
                  $"{TransactionType:g}".ToFriendlyName())
      End Get
    End Property

    Public ReadOnly Property Code As String Implements ICRMLink.Code
      Get
        Return GetProperty(_CodeProperty)
      End Get
    End Property
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

    Public ReadOnly Property Description As String Implements ICRMLink.Description
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    Public Property Comments As String
      Get
        Return GetProperty(_CommentsProperty)
      End Get
      Set(value As String)
        ' Comments is the only property with a setter; every other value is set through
        ' LoadProperty by the data-access methods.
        SetProperty(_CommentsProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _CommentsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Comments)

#Region " Declarations "

    Friend ReadOnly Property RootParent As SaleLinkList
      Get
        ' Returns Nothing when the link is not held in a SaleLinkList, for example before it has
        ' been added to one.
        Return TryCast(Me.Parent, SaleLinkList)
      End Get
    End Property

#End Region

#Region " Business & Validation Rules "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' The self-link check is attached to ObjectTypeName, so a broken-rule message is reported
      ' against that property.
      ValidationRules.AddRule(AddressOf CheckIfLinkIsSameAsParent, _
                               _ObjectTypeNameProperty)

    End Sub

    Private Shared Function CheckIfLinkIsSameAsParent(ByVal target As SaleLink, ByVal e As Csla.Validation.RuleArgs) As Boolean

      ' Treats the linked record as a lead only when ParentType equals the Lead type resolved by
      ' name; any other type, including a transaction type, counts as an opportunity here.
      Dim ParentObjectType As ObjectType = If(target.ParentType.Equals(Type.GetType("Calvefen.Vision.Platform.ContactManagement.Lead")), ObjectType.Lead, ObjectType.Opportunity)

      ' A link with no parent always passes. Otherwise the rule fails when the link's object type
      ' matches that kind and the linked record's id equals the owning list's ParentId. Example: a
      ' list with ParentId 42 and a link with ParentType Lead, ObjectType Lead and ParentId 42
      ' gives "Lead cannot be linked to itself."; the same link with ParentId 43 passes.
      If target.Parent IsNot Nothing AndAlso ((ParentObjectType.Equals(ObjectType.Lead) AndAlso target.ObjectType.Equals(ObjectType.Lead)) _
                                               OrElse (ParentObjectType.Equals(ObjectType.Opportunity) AndAlso target.ObjectType.Equals(ObjectType.Opportunity))) _
                                               AndAlso target.RootParent.ParentId = target.ParentId Then
        e.Description = String.Format("{0} cannot be linked to itself.", ParentObjectType)
        Return False
      End If

      Return True
    End Function

#End Region

#Region " Authorisation Rules "

    Public Function CanEdit() As Boolean Implements ICRMLink.CanEdit
      ' Permission is checked against the linked record's type name, so edit rights follow that
      ' record rather than the sale link.
      Return Principal.CurrentPrincipal.CanEditObject(ParentType.FullName)
    End Function

    Public Function CanAccess() As Boolean Implements ICRMLink.CanAccess
      ' Access uses the same rule, based on the linked record's type full name.
      Return Principal.CurrentPrincipal.CanAccessObject(ParentType.FullName)
    End Function

#End Region

#End Region

#Region " Constructors "

    Private Sub New()
      'Enforce use of a factory method.
    End Sub

#End Region

#Region " Data Access "


    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As SaleLink
      ' Used by SaleLinkList.Child_Fetch for each row of getSaleLinkInfo; the reader must already
      ' be positioned on a row.
      Return DataPortal.FetchChild(Of SaleLink)(edr)
    End Function

    Friend Shared Function GetObject(ByVal ObjectId As Integer, ByVal ObjectType As Type) As SaleLink

      ' Called by SaleLinkList.AddNew. CSLA routes both arguments to Child_Create and marks the
      ' child as new, so the next save inserts it.
      Return DataPortal.CreateChild(Of SaleLink)(ObjectId, ObjectType)
    End Function

    Private Sub Child_Create(ByVal ObjectId As Integer, ByVal ObjectType As Type)

      Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlCommand = cm.Connection.CreateCommand()

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[getLinkInfo]"

          cmd.Parameters.AddWithValue("@ObjectId", ObjectId)
          cmd.Parameters.AddWithValue("@ObjectTypeFullName", ObjectType.FullName)

          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            With edr
              ' The item being linked is stored as the parent. If getLinkInfo returns no row,
              ' every other property keeps its default.
              LoadProperty(_ParentIdProperty, ObjectId)
              LoadProperty(_ParentTypeProperty, ObjectType)
              If .Read Then
                ' The Id comes from GetNextId until DoInsertUpdate replaces it with the value
                ' returned in @SaleLinkId.
                LoadProperty(_IdProperty, GetNextId())
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' A null TransactionTypeId means the linked record has an object type, so only one
                ' of the two type properties is loaded.
                If .IsDBNull("TransactionTypeId") Then
                  LoadProperty(_ObjectTypeProperty, .GetEnum(Of ObjectType)("ObjectTypeId"))
                Else
                  LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                End If
              End If
            End With
          End Using
        End Using
      End Using
    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        LoadProperty(_IdProperty, .GetInteger("SaleLinkId"))
        LoadProperty(_ParentIdProperty, .GetInteger("ParentId"))
        ' Type.GetType with throwOnError False and ignoreCase True matches the stored name
        ' case-insensitively and returns Nothing instead of throwing when the name cannot be
        ' resolved.
        LoadProperty(_ParentTypeProperty, Type.GetType(.GetString("ParentTypeFullName"), False, True))
        LoadProperty(_CodeProperty, .GetString("Code"))
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        ' Comments is loaded only here; a link built by Child_Create starts without any.
        LoadProperty(_CommentsProperty, .GetString("Comments"))
        ' Uses the same either-or rule as Child_Create.
        If .IsDBNull("TransactionTypeId") Then
          LoadProperty(_ObjectTypeProperty, .GetEnum(Of ObjectType)("ObjectTypeId"))
        Else
          LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
        End If
      End With
    End Sub

    Private Sub Child_Insert(parent As Sale(Of Lead))
      ' CSLA calls Child_Insert and Child_Update with the owning sale. Both go through
      ' DoInsertUpdate, which sends the current Id to mergeSaleLink in either case.
      DoInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(parent As Sale(Of Lead))
      DoInsertUpdate(parent)
    End Sub

    Private Sub Child_DeleteSelf()

      Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlCommand = cm.Connection.CreateCommand()

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[deleteSaleLink]"

          ' Deletes by the stored Id alone; neither the sale nor the linked record is passed.
          cmd.Parameters.AddWithValue("@SaleLinkId", Me.Id)
          cmd.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    Private Sub DoInsertUpdate(parent As Sale(Of Lead))
      Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlCommand = cm.Connection.CreateCommand()

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[mergeSaleLink]"

          ' @SaleLinkId is sent in and read back, so after the call the link's Id is whatever the
          ' procedure returns.
          cmd.Parameters.AddWithValue("@SaleLinkId", Me.Id).Direction = ParameterDirection.InputOutput
          cmd.Parameters.Add("@LastModifiedOn", SqlDbType.DateTime).Direction = ParameterDirection.Output

          ' parent.Id supplies the sale id; ParentId and both forms of ParentType identify the
          ' linked record.
          cmd.Parameters.AddWithValue("@SaleId", parent.Id)
          cmd.Parameters.AddWithValue("@ParentId", Me.ParentId)
          cmd.Parameters.AddWithValue("@ParentType", Me.ParentType.Name)
          cmd.Parameters.AddWithValue("@ParentTypeFullName", Me.ParentType.FullName)
          cmd.Parameters.AddWithValue("@Comments", Me.Comments)
          ' The current user's name is stored as the last modifier.
          cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
          cmd.ExecuteNonQuery()

          ' Replacing the Id here means a later save or delete of the same object uses the stored
          ' id.
          LoadProperty(_IdProperty, cmd.Parameters("@SaleLinkId").Value)

          ' Keeps the timestamp returned in @LastModifiedOn in _LastModifiedDateTime.
          _LastModifiedDateTime = CDate(cmd.Parameters("@LastModifiedOn").Value)
        End Using
      End Using
    End Sub

#End Region

  End Class

End Namespace
