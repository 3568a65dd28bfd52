' Loads and saves extended property templates, and lists them in read-only form.
' GetExtendedPropertiesTemplate fetches one editable template by id. Its item list is loaded on
' first use, and saving writes only that child list inside a transaction. For the list,
' DataPortal_Fetch reads every row of the expanded view and passes each reader row to
' ExtendedPropertyTemplateInfo.GetObject, which fills an info object through Child_Fetch.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions

Namespace Admin

	<Serializable()>
	Public Class ExtendedPropertyTemplate
		Inherits CalvefenGeneralBusinessBase(Of ExtendedPropertyTemplate)

#Region " Properties "

		Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
		Public Overrides ReadOnly Property Id() As Integer
			Get
				Return ReadProperty(_IdProperty)
			End Get
		End Property

		Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
		Public Property Description() As String
			Get
				Return ReadProperty(_DescriptionProperty)
			End Get
			Set(value As String)
				SetProperty(_DescriptionProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ObjectType)
		Public ReadOnly Property ObjectType() As String
			Get
				Return ReadProperty(_ObjectTypeProperty)
			End Get
		End Property

		''' <summary>
		''' Marked lazy-load, so the item list is not filled during fetch or create and is only
		''' loaded by the TemplateItems getter.
		''' </summary>
		Private Shared ReadOnly _TemplateItemsProperty As PropertyInfo(Of ExtendedPropertyTemplateItemList) = RegisterProperty(Of ExtendedPropertyTemplateItemList)(Function(c) c.TemplateItems, RelationshipTypes.LazyLoad)
		Public ReadOnly Property TemplateItems() As ExtendedPropertyTemplateItemList
			Get
				' The first read loads the list by the current Id, so Id must already be loaded;
				' later reads return the same stored list.
				If Not FieldManager.FieldExists(_TemplateItemsProperty) Then
					LoadProperty(_TemplateItemsProperty, ExtendedPropertyTemplateItemList.GetList(Id))
				End If
				Return ReadProperty(_TemplateItemsProperty)
			End Get
		End Property

#End Region

		''' <summary>
		''' Branches are checked in order. Reading TemplateItems here may trigger the lazy load. For
		''' example, a template with no deleted items, IsDeleted true, CanDelete true, and neither
		''' add nor edit rights skips the first two branches and returns False at the third.
		''' </summary>
		Protected Overrides ReadOnly Property BypassSecurityChecks As Boolean
			Get
				If TemplateItems.HasDeletedItems AndAlso CanDelete() Then
					Return True
				ElseIf Me.IsDeleted AndAlso Not CanDelete() Then
					'the property may be deleted but we do not have permission, should fail the security
					Return False
				ElseIf Not CanAdd() AndAlso Not CanEdit() Then
					Return False
				Else
					Return True
				End If
			End Get
		End Property

		Public Shared Function GetExtendedPropertiesTemplate(TemplateId As Integer) As ExtendedPropertyTemplate
			Return DataPortal.Fetch(Of ExtendedPropertyTemplate)(New SingleCriteria(Of ExtendedPropertyTemplate, Integer)(TemplateId))
		End Function

#Region " Constructors "
		Private Sub New()
			DisableIEditableObject = True
		End Sub
#End Region

#Region " Data Access "

		Protected Overrides Sub DataPortal_Create()
			' The Id is loaded before the base create runs, so a new template already has the key
			' its lazy item list will be fetched by.
			LoadProperty(_IdProperty, GetNextId())
			MyBase.DataPortal_Create()
		End Sub

		Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of ExtendedPropertyTemplate, Integer))
			Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
				Using cmd = cm.Connection.CreateCommand()
					cmd.CommandType = CommandType.Text
					' Only the table and column names are formatted into the text; the id value
					' goes in as the @ExtendedPropertyTemplateId parameter.
					cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ExtendedPropertyTemplateId", "[admin].[ExtendedPropertyTemplate]", "ExtendedPropertyTemplateId")
					cmd.Parameters.AddWithValue("@ExtendedPropertyTemplateId", criteria.Value)
					Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
						With dr
							' With no matching row, DoesNotExistException is thrown; otherwise
							' only the first row is read.
							If Not .Read Then Throw New Platform.Core.Exception.DoesNotExistException(Me.GetType)
							LoadProperty(_IdProperty, .GetInteger("ExtendedPropertyTemplateId"))
							LoadProperty(_DescriptionProperty, .GetString("Description"))
							LoadProperty(_ObjectTypeProperty, .GetString("ObjectType"))
						End With
					End Using
				End Using
			End Using
		End Sub

		''' <summary>
		''' The timeout of 600 is in seconds, and it covers every child update in one transaction
		''' scope.
		''' </summary>
		<Transactional(TransactionalTypes.TransactionScope, 600)>
		Protected Overrides Sub DataPortal_Update()
			' Only child objects are saved here; Description is not written back by this method.
			FieldManager.UpdateChildren(Me)
		End Sub

#End Region

	End Class

	<Serializable()>
	Public Class ExtendedPropertyTemplateInfo
		Inherits CalvefenReadOnlyBase(Of ExtendedPropertyTemplateInfo)

#Region " Properties "

		Private _Id As Integer
		Public Overrides ReadOnly Property Id() As Integer
			Get
				Return _Id
			End Get
		End Property
		Private _ObjectType As String
		Public ReadOnly Property ObjectType() As String
			Get
				Return _ObjectType
			End Get
		End Property

		Private _Description As String
		Public ReadOnly Property Description() As String
			Get
				Return _Description
			End Get
		End Property

		Private _NumberOfFields As Integer
		Public ReadOnly Property NumberOfFields() As Integer
			Get
				Return _NumberOfFields
			End Get
		End Property

		Private _GroupTemplate As Boolean
		Public ReadOnly Property GroupTemplate() As Boolean
			Get
				Return _GroupTemplate
			End Get
		End Property

#End Region

#Region " Constructors "

		''' <summary>
		''' Used by the info list with a reader already positioned on a row; FetchChild routes to
		''' Child_Fetch.
		''' </summary>
		Friend Shared Function GetObject(dr As Core.Data.ExtendedSafeDataReader) As ExtendedPropertyTemplateInfo
			Return DataPortal.FetchChild(Of ExtendedPropertyTemplateInfo)(dr)
		End Function

		Private Sub New()
			'Forcing Info Objects to be created via the factory
		End Sub

#End Region

#Region " Data Access "

		''' <summary>
		''' When loaded by the Infomation List, a data reader object will be passed in
		''' containing all the neccessary row information
		''' </summary>
		''' <param name="dr">Data reader containing row information for this object</param>
		''' <remarks>Not to be called directly, called by csla when DataPortal.FetchChild(Of ExtendedPropertyTemplateInfo)(dr) is called</remarks>
		Private Sub Child_Fetch(dr As Core.Data.ExtendedSafeDataReader)
			With dr
				_Id = .GetInteger("ExtendedPropertyTemplateId")
				' ObjectType is converted with ToFriendlyName here, while the editable template
				' keeps the stored value unchanged.
				_ObjectType = .GetString("ObjectType").ToFriendlyName()
				_Description = .GetString("Description")
				' FieldCount and GroupTemplate come from the expanded view the list queries, not
				' from the base template table.
				_NumberOfFields = .GetInteger("FieldCount")
				_GroupTemplate = .GetBoolean("GroupTemplate")
			End With
		End Sub

#End Region

	End Class

	<Serializable()>
	Public Class ExtendedPropertyTemplateInfoList
		Inherits CalvefenReadOnlyListBase(Of ExtendedPropertyTemplateInfoList, ExtendedPropertyTemplateInfo)

#Region " Constructors "
		Public Sub New()
			MyBase.New()
		End Sub
#End Region

		''' <remarks>
		''' Called by csla when DataPortal.Fetch(Of ExtendedPropertyTemplateInfoList)() is called
		''' </remarks>
		Private Sub DataPortal_Fetch()
			' The list is unlocked and change events are muted so each Add during loading neither
			' fails nor raises an event.
			IsReadOnly = False
			RaiseListChangedEvents = False

			Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
				Using cmd = cm.Connection.CreateCommand()
					cmd.CommandType = CommandType.Text
					' Rows are sorted by GroupTemplate first and then by id, so templates sharing
					' a GroupTemplate value stay together in id order.
					cmd.CommandText = String.Format("SELECT {0},{1},{2},{3}, {4} FROM {5} ORDER BY {4},{0}", "ExtendedPropertyTemplateId", "ObjectType", "Description", "FieldCount", "GroupTemplate", "[admin].[ExtendedPropertyTemplateExpanded]")
					Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
						While dr.Read()
							Add(ExtendedPropertyTemplateInfo.GetObject(dr))
						End While
					End Using
				End Using
			End Using

			' Both flags are restored only after the reader loop finishes, so the list is
			' read-only again once loading completes.
			IsReadOnly = True
			RaiseListChangedEvents = True
		End Sub
	End Class
End Namespace
