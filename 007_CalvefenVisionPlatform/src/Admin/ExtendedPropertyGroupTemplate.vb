' Editable root for one extended-property group template. GetExtendedPropertiesTemplate sends the
' template id through the data portal to DataPortal_Fetch, which selects from the expanded
' template view only rows marked as group templates and loads the first row in Fetch. The template
' group items load lazily on first read, and only for group templates. Saving runs
' DataPortal_Update, which writes only the child objects inside one transaction.
' BypassSecurityChecks uses the shared add, edit and delete permissions and the state of the items
' to decide whether the base class skips its checks.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports System.ComponentModel

Namespace Admin
<Serializable()> _
Public Class ExtendedPropertyGroupTemplate
    Inherits CalvefenGeneralBusinessBase(Of ExtendedPropertyGroupTemplate)


#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return MyBase.ReadProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public Property Description() As String
        Get
            Return MyBase.ReadProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ObjectType)
    Public ReadOnly Property ObjectType() As String
        Get
            Return MyBase.ReadProperty(_ObjectTypeProperty)
        End Get
    End Property

    Private Shared ReadOnly _IsTemplateGroupProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsTemplateGroup)
    Public ReadOnly Property IsTemplateGroup() As Boolean
        Get
            Return MyBase.ReadProperty(_IsTemplateGroupProperty)
        End Get
    End Property

    Private Shared ReadOnly _TemplateGroupItemsProperty As PropertyInfo(Of ExtendedPropertyTemplateGroupItemList) = RegisterProperty(Of ExtendedPropertyTemplateGroupItemList)(Function(c) c.TemplateGroupItems, RelationshipTypes.LazyLoad)
    Public ReadOnly Property TemplateGroupItems() As ExtendedPropertyTemplateGroupItemList
        Get
            ' Lazy load: the list is fetched once by this template's Id and then kept in the field
            ' manager. For a template that is not a group template no load happens, and the read
            ' returns whatever the field manager holds.
            If Not FieldManager.FieldExists(_TemplateGroupItemsProperty) AndAlso Me.IsTemplateGroup Then
                LoadProperty(_TemplateGroupItemsProperty, ExtendedPropertyTemplateGroupItemList.GetList(Id))
            End If

            Return ReadProperty(_TemplateGroupItemsProperty)
        End Get
    End Property

    Protected Overrides ReadOnly Property BypassSecurityChecks() As Boolean
        Get
            ' Branches are tried top down, so pending item deletions plus delete permission win
            ' even when the user may neither add nor edit. Example: a user with delete but no add
            ' or edit rights who removed an item gets True. The same user with no removed items,
            ' and the template not deleted, gets False from the third branch. Reading
            ' TemplateGroupItems here can trigger the lazy load.
            If Me.TemplateGroupItems.HasDeletedItems AndAlso CalvefenGeneralBusinessBase(Of ExtendedPropertyGroupTemplate).CanDelete() Then
                Return True
            ElseIf IsDeleted AndAlso Not CalvefenGeneralBusinessBase(Of ExtendedPropertyGroupTemplate).CanDelete() Then
                Return False
            ElseIf Not CalvefenGeneralBusinessBase(Of ExtendedPropertyGroupTemplate).CanAdd() AndAlso Not CalvefenGeneralBusinessBase(Of ExtendedPropertyGroupTemplate).CanEdit() Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

#End Region

#Region " Shared Methods "

    Public Shared Function GetExtendedPropertiesTemplate(ByVal TemplateId As Integer) As ExtendedPropertyGroupTemplate
        Return DataPortal.Fetch(Of ExtendedPropertyGroupTemplate)(New SingleCriteria(Of ExtendedPropertyGroupTemplate, Integer)(TemplateId))
    End Function
#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private, so instances come through the shared fetch or the data portal. IEditableObject
    ''' handling is turned off so data binding does not open edit levels on this object.
    ''' </summary>
    Private Sub New()
        DisableIEditableObject = True
    End Sub

#End Region

#Region " Data Access "

    Private Sub Fetch(ByVal dr As ExtendedSafeDataReader)
        ' Only the first row is read. No row means the id is absent or is not a group template,
        ' and a DoesNotExistException is raised.
        If Not dr.Read() Then
            Throw New DoesNotExistException(Me.GetType)
        End If

        With dr
            LoadProperty(_IdProperty, .GetInteger("ExtendedPropertyTemplateId"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            LoadProperty(_ObjectTypeProperty, .GetString("ObjectType"))
            LoadProperty(_IsTemplateGroupProperty, .GetBoolean("GroupTemplate"))
        End With

    End Sub

    Protected Overrides Sub DataPortal_Create()
        ' The id comes from GetNextId and is loaded before the base create runs.
        LoadProperty(_IdProperty, GetNextId())

        MyBase.DataPortal_Create()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ExtendedPropertyGroupTemplate, Integer))
        Using MyCnManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = MyCnManager.Connection.CreateCommand
                cmd.CommandType = System.Data.CommandType.Text
                ' The id goes in as a parameter, and the GroupTemplate = 1 filter keeps templates
                ' that are not group templates out.
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ExtendedPropertyGroupTemplateId AND {2} = 1", "[admin].[ExtendedPropertyTemplateExpanded]", "ExtendedPropertyTemplateId", "GroupTemplate")

                cmd.Parameters.AddWithValue("@ExtendedPropertyGroupTemplateId", criteria.Value)
                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Fetch(dr)
                End Using
            End Using
        End Using

    End Sub

#End Region

    ''' <summary>
    ''' Runs inside a TransactionScope with a 600-second timeout, so all child writes commit or roll
    ''' back together. The template's own fields are not written here.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope, 600)>
    Protected Overrides Sub DataPortal_Update()
        FieldManager.UpdateChildren()
    End Sub

    <System.Serializable()> _
   Private Class CriteriaById

        Private _Id As Integer
        Public ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public Sub New(ByVal Id As Integer)
            _Id = Id
        End Sub
    End Class

    <System.Serializable()> _
    Private Class CriteriaByType
        Private _objectType As String
        Public ReadOnly Property ObjectType As String
            Get
                Return _objectType
            End Get
        End Property

        Public Sub New(ByVal objectType As String)
            _objectType = objectType
        End Sub

    End Class

End Class
End Namespace
