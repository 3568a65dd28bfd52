' Defines an editable root object for a service model, built on CSLA managed properties. It holds
' code, description, an active flag, make, year and free text, plus child lists for contracts,
' meters, bulletins, errors and products, and a document list loaded on first use.
' DataPortal_Create seeds a provisional Id, Active set to True and empty child lists.
' DataPortal_Fetch reads the main row and three child result sets from one stored procedure, then
' loads contracts, meters and extended properties by Id. Insert and update share DoInsertUpdate,
' which merges the row, reads back the stored Id and timestamp, and only then saves the children.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Contact
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.BusinessRule.Severity
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service

  <Serializable()> Public NotInheritable Class ServiceModel
    Inherits CalvefenBusinessBase(Of ServiceModel)
    Implements ICloneAsNew, IDocumentStoreList, IExtendedProperty

#Region " Business Methods "

#Region " Properties "

    ''' <summary>
    ''' Id is read-only from outside and changes only through LoadProperty and SetProperty inside
    ''' the class: on create, fetch, save and CloneAsNew. It is also the ParentID used for extended
    ''' properties.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ServiceModel) c.Id)
    Public Overrides ReadOnly Property Id() As Integer Implements IExtendedProperty.ParentID
      Get
        Return Me.GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceModel) c.Code)
    ''' <summary>
    ''' Besides being required and at most 25 characters, Code is checked for duplicates by the rule
    ''' registered in AddBusinessRules.
    ''' </summary>
    <Required(), StringLength(25)>
    Public Property Code() As String
      Get
        Return Me.GetProperty(_CodeProperty)
      End Get
      Set(value As String)
        Me.SetProperty(_CodeProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceModel) c.Description)
    <Required(), StringLength(50)>
    Public Property Description() As String
      Get
        Return Me.GetProperty(_DescriptionProperty)
      End Get
      Set(value As String)
        Me.SetProperty(_DescriptionProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceModel) c.ExtendedDescription)
    <StringLength(100)>
    Public Property ExtendedDescription() As String
      Get
        Return Me.GetProperty(_ExtendedDescriptionProperty)
      End Get
      Set(value As String)
        Me.SetProperty(_ExtendedDescriptionProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As ServiceModel) c.Active)
    ''' <summary>
    ''' IsActive only forwards to Active, so both names read and write the same _ActiveProperty
    ''' value.
    ''' </summary>
    <Obsolete("Use Active property instead")>
    Public Property IsActive() As Boolean
      Get
        Return Me.Active
      End Get
      Set(value As Boolean)
        Me.Active = value
      End Set
    End Property

    Public Property Active() As Boolean
      Get
        Return Me.GetProperty(_ActiveProperty)
      End Get
      Set(ByVal value As Boolean)
        Me.SetProperty(_ActiveProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceModel) c.Remarks)
    Public Property Remarks() As String
      Get
        Return GetProperty(_RemarksProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_RemarksProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly _MakeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceModel) c.Make)
    <StringLength(50)>
    Public Property Make As String
      Get
        Return GetProperty(_MakeProperty)
      End Get
      Set(value As String)
        SetProperty(_MakeProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _YearProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(c As ServiceModel) c.Year)
    ''' <summary>
    ''' Year is nullable: a missing year is saved as DBNull and read back through
    ''' GetNullableInteger.
    ''' </summary>
    Public Property Year As Integer?
      Get
        Return GetProperty(_YearProperty)
      End Get
      Set(value As Integer?)
        SetProperty(_YearProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _ContractsProperty As PropertyInfo(Of ServiceModelContractList) = RegisterProperty(Of ServiceModelContractList)(Function(c As ServiceModel) c.Contracts)
    ''' <summary>
    ''' The child list properties have no setter; their instances are put in place only by
    ''' DataPortal_Create and DataPortal_Fetch.
    ''' </summary>
    Public ReadOnly Property Contracts() As ServiceModelContractList
      Get
        Return Me.GetProperty(_ContractsProperty)
      End Get
    End Property

    Private Shared ReadOnly _MetersProperty As PropertyInfo(Of ServiceModelMeterList) = RegisterProperty(Of ServiceModelMeterList)(Function(c As ServiceModel) c.Meters)
    Public ReadOnly Property Meters() As ServiceModelMeterList
      Get
        Return Me.GetProperty(_MetersProperty)
      End Get
    End Property

    Private Shared ReadOnly _BulletinsProperty As PropertyInfo(Of ServiceModelBulletinList) = RegisterProperty(Of ServiceModelBulletinList)(Function(c As ServiceModel) c.Bulletins)
    Public ReadOnly Property Bulletins() As ServiceModelBulletinList
      Get
        Return Me.GetProperty(_BulletinsProperty)
      End Get
    End Property

    Private Shared ReadOnly _ErrorsProperty As PropertyInfo(Of ServiceModelErrorList) = RegisterProperty(Of ServiceModelErrorList)(Function(c As ServiceModel) c.Errors)
    Public ReadOnly Property Errors() As ServiceModelErrorList
      Get
        Return Me.GetProperty(_ErrorsProperty)
      End Get
    End Property

    Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of ServiceModelProductList) = RegisterProperty(Of ServiceModelProductList)(Function(c As ServiceModel) c.Products)
    Public ReadOnly Property Products() As ServiceModelProductList
      Get
        Return Me.GetProperty(_ProductsProperty)
      End Get
    End Property

    Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(c As ServiceModel) c.ExtendedProperties)
    Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
      Get
        Return Me.GetProperty(_ExtendedPropertiesProperty)
      End Get
    End Property

    Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentStoreList) = RegisterProperty(Of DocumentStoreList)(Function(c As ServiceModel) c.Documents)
    Public ReadOnly Property Documents As DocumentStoreList Implements IDocumentStoreList.Documents
      Get
        ' Documents are not read during fetch; the first access loads them for the Id current at
        ' that moment and keeps them in the field manager.
        If Not FieldManager.FieldExists(_DocumentsProperty) Then
          LoadProperty(_DocumentsProperty, DocumentStoreList.GetList(Id, Me.GetType))
        End If
        Return GetProperty(_DocumentsProperty)
      End Get
    End Property

    Private Shared ReadOnly _DocumentsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As ServiceModel) c.DocumentsExist)
    Public ReadOnly Property DocumentsExist As Boolean Implements IDocumentStoreList.DocumentsExist
      Get
        ' Once the full list is loaded, its contents answer the question directly. Otherwise a
        ' separate existence check is run once and cached in its own field, and that cached answer
        ' is returned until the list itself gets loaded.
        If FieldManager.FieldExists(_DocumentsProperty) Then
          Return Documents.Any
        Else
          If Not FieldManager.FieldExists(_DocumentsExistProperty) Then
            LoadProperty(_DocumentsExistProperty, DocumentStoreList.Exists(Id, Me.GetType))
          End If
          Return ReadProperty(_DocumentsExistProperty)
        End If
      End Get
    End Property

#End Region

#Region " Extended Properties "

    ''' <summary>
    ''' Each recognised child list or item type raises PropertyHasChanged for the parent property
    ''' that owns it, so rules and bindings on that property see nested edits. Charge breaks sit
    ''' under meters, so their changes are reported as Meters. Error list changes and unmatched
    ''' types raise nothing beyond the base handling.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)

      MyBase.OnChildChanged(e)

      If TypeOf e.ChildObject Is ServiceModelMeterList OrElse _
         TypeOf e.ChildObject Is ServiceModelMeter Then
        PropertyHasChanged(_MetersProperty.Name)
      ElseIf TypeOf e.ChildObject Is ServiceModelMeterChargeBreakList OrElse _
         TypeOf e.ChildObject Is ServiceModelMeterChargeBreak Then
        PropertyHasChanged(_MetersProperty.Name)
      ElseIf TypeOf e.ChildObject Is ServiceModelContractList OrElse _
              TypeOf e.ChildObject Is ServiceModelContract Then
        PropertyHasChanged(_ContractsProperty.Name)
      ElseIf TypeOf e.ChildObject Is ServiceModelBulletinList OrElse _
             TypeOf e.ChildObject Is ServiceModelBulletin Then
        PropertyHasChanged(_BulletinsProperty.Name)
      ElseIf TypeOf e.ChildObject Is ServiceModelProductList OrElse _
             TypeOf e.ChildObject Is ServiceModelProduct Then
        PropertyHasChanged(_ProductsProperty.Name)
      End If

    End Sub

#End Region

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()

      ' Registers the shared no-duplicates rule on Code. It names the [sv].[ServiceModel] table,
      ' its Code column and ServiceModelId as the key column; the trailing 5 is passed through as
      ' given.
      ValidationRules.AddRule(Of Object, CommonRules.NoDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[sv].[ServiceModel]", "Code", "ServiceModelId", Nothing), 5)

    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The private constructor keeps creation inside the data portal and the shared factory
    ''' methods.
    ''' </summary>
    Private Sub New()
      DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' Resolves the Id with a parameterised scalar query and delegates to the Id-based GetObject.
    ''' For example, if code "X1" maps to 42, GetObject(42) is called. An unknown code gives no
    ''' value and raises DoesNotExistException rather than returning Nothing.
    ''' </summary>
    Public Overloads Shared Function GetObject(code As String) As ServiceModel
      Dim ID As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "ServiceModelId", "[sv].[ServiceModel]", "Code"), "@Code", code)
      If ID.HasValue Then
        Return GetObject(ID.Value)
      Else
        Throw New DoesNotExistException(GetType(ServiceModel))
      End If
    End Function

    Protected Overrides Sub DataPortal_Create()

      ' The Id from GetNextId is only provisional; DoInsertUpdate sends it in and replaces it with
      ' the value the merge procedure returns.
      LoadProperty(_IdProperty, GetNextId())
      LoadProperty(_ActiveProperty, True)
      ' Extended properties are keyed by type name and this provisional Id.
      LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(Me.GetType.Name, Id))
      LoadProperty(_ContractsProperty, ServiceModelContractList.NewList)
      LoadProperty(_BulletinsProperty, ServiceModelBulletinList.NewList)
      LoadProperty(_ErrorsProperty, ServiceModelErrorList.NewList)
      LoadProperty(_MetersProperty, ServiceModelMeterList.NewList)
      LoadProperty(_ProductsProperty, ServiceModelProductList.NewList)

      ' The base create runs last, after every field above has been loaded.
      MyBase.DataPortal_Create()

    End Sub

    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of ServiceModel, Integer))

      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[getServiceModel]"
          cmd.Parameters.AddWithValue("@ServiceModelId", criteria.Value)
          ' The procedure's result sets must come in this order: the main row, then bulletins,
          ' errors and products. Each NextResult advances to the set the following list reads, so
          ' a change in the procedure's order would feed rows to the wrong list.
          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            If dr.Read() Then
              LoadProperty(_IdProperty, dr.GetInteger("ServiceModelId"))
              LoadProperty(_CodeProperty, dr.GetString("Code"))
              LoadProperty(_DescriptionProperty, dr.GetString("Description"))
              ' The IsActive column maps to the Active property.
              LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
              LoadProperty(_ExtendedDescriptionProperty, dr.GetString("ExtendedDescription"))
              LoadProperty(_RemarksProperty, dr.GetString("Remarks"))
              LoadProperty(_MakeProperty, dr.GetString("Make"))
              LoadProperty(_YearProperty, dr.GetNullableInteger("Year"))
              _CreatedBy = dr.GetString("CreatedBy")
              _CreationDateTime = dr.GetDateTime("CreatedOn")
              _LastModifiedBy = dr.GetString("LastModifiedBy")
              _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")
              dr.NextResult()
              LoadProperty(_BulletinsProperty, ServiceModelBulletinList.GetList(dr))
              dr.NextResult()
              LoadProperty(_ErrorsProperty, ServiceModelErrorList.GetList(dr))
              dr.NextResult()
              LoadProperty(_ProductsProperty, ServiceModelProductList.GetList(dr))
            Else
              ' A missing row raises DoesNotExistException, so a half-loaded object is never
              ' returned.
              Throw New DoesNotExistException(Me.GetType)
            End If
          End Using
        End Using
        ' These loads run after the reader is disposed, still inside the connection manager's
        ' Using block, and are keyed by the Id just read.
        LoadProperty(_ContractsProperty, ServiceModelContractList.GetList(Id))
        LoadProperty(_MetersProperty, ServiceModelMeterList.GetList(Id))
        LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(Me.GetType.Name, Id))
      End Using

    End Sub

    ''' <summary>
    ''' The TransactionScope attribute makes the row merge, child saves and log entry commit or roll
    ''' back together.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()
      DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
      DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete(criteria As SingleCriteria(Of ServiceModel, Integer))

      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        ' The log entry is written before the delete inside the same transaction, so a failed
        ' delete also rolls back the entry.
        ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

        Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[deleteServiceModel]"
          cmd.Parameters.AddWithValue("@ServiceModelId", criteria.Value)
          cmd.ExecuteNonQuery()
        End Using
      End Using

    End Sub

    Private Sub DoInsertUpdate()
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ' Only deactivating an existing record goes through InactiveDeleteRule first; new records
        ' and active ones skip the check.
        If Not IsNew AndAlso Not Active Then
          InactiveDeleteRule.CanMakeRecordInactive(GetType(ServiceModel), Id, True)
        End If
        Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[mergeServiceModel]"
          ' The Id parameter is input-output. The procedure receives the provisional or existing
          ' Id and returns the stored one, which is loaded back after execution.
          Dim IdParam As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@ServiceModelId", Id)
          IdParam.Direction = ParameterDirection.InputOutput
          ' As an output-only parameter, its input value is not sent; the procedure's timestamp is
          ' read back after the call.
          Dim DateParam As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", _LastModifiedDateTime)
          DateParam.Direction = ParameterDirection.Output
          cmd.Parameters.AddWithValue("@Code", Code)
          cmd.Parameters.AddWithValue("@Description", Description)
          cmd.Parameters.AddWithValue("@IsActive", Active)
          cmd.Parameters.AddWithValue("@ExtendedDescription", ExtendedDescription)
          cmd.Parameters.AddWithValue("@Remarks", Remarks)
          cmd.Parameters.AddWithValue("@Make", Make)
          ' A null Year is sent as DBNull.Value; otherwise its integer value is sent.
          cmd.Parameters.AddWithValue("@Year", IIf(Year.HasValue, Year.GetValueOrDefault(), DBNull.Value))
          cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
          cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY")

          cmd.ExecuteNonQuery()
          LoadProperty(_IdProperty, DirectCast(IdParam.Value, Integer))
          _LastModifiedDateTime = DirectCast(DateParam.Value, Date)
          _LastModifiedBy = Principal.CurrentPrincipal.UserName
          ' IsNew still reflects the state before this save, so the creation audit fields are
          ' copied only on insert. The log action is chosen by the same test.
          If IsNew Then
            _CreationDateTime = _LastModifiedDateTime
            _CreatedBy = _LastModifiedBy
          End If
          ' Children are saved after the stored Id is loaded so they are written against the final
          ' parent Id; moving this earlier would save them with the provisional one.
          FieldManager.UpdateChildren(Me)
          ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
        End Using
      End Using
    End Sub

#End Region

    ''' <summary>
    ''' Turns this instance into an unsaved copy with a fresh Id, an empty Code and Active set to
    ''' True, while child lists and other fields stay as they are. SetProperty is used, so these
    ''' changes raise notifications and rerun rules; the empty Code then fails its Required rule
    ''' until a new code is set.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
      MarkNew()
      SetProperty(_IdProperty, GetNextId())
      SetProperty(_CodeProperty, String.Empty)
      SetProperty(_ActiveProperty, True)
    End Sub

  End Class


End Namespace
