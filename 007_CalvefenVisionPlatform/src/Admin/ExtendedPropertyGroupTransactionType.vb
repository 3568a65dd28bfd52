' Editable child that links a template item to one transaction type and carries its active flag.
' Its parent is an ExtendedPropertyTemplateGroupItem, which the CSLA child portal passes in on
' insert and update. DoInsertUpdate then runs a merge stored procedure built from the parent's
' field definition plus this object's template id, Id and IsActive, and reads back the stored id.
' Rows are loaded by Child_Fetch from a reader that the list positions. Deletion runs a separate
' delete procedure and writes an application-log entry first.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Models
Imports Calvefen.Vision.Platform.Validation

Namespace Admin
<Serializable()> _
Public Class ExtendedPropertyGroupTransactionType
    Inherits CalvefenGeneralBusinessBase(Of ExtendedPropertyGroupTransactionType)

#Region " Business Methods & Shared Methods "
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _TextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Text)
    ''' <summary>
    ''' The validation attributes sit on a read-only property whose value is set only in
    ''' Child_Fetch.
    ''' </summary>
    <Required()>
    <StringLength(100)>
    Public ReadOnly Property Text() As String
        Get
            Return GetProperty(_TextProperty)
        End Get
    End Property

    Private Shared ReadOnly _TemplateIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TemplateId)
    Public ReadOnly Property TemplateId() As Integer
        Get
            Return GetProperty(_TemplateIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
    Public Property IsActive() As Boolean
        Get
            Return GetProperty(_IsActiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_IsActiveProperty, value)
        End Set
    End Property

#End Region

#Region " Exists "

#End Region

#Region " Criteria "

#End Region

#Region " Constructors "

#End Region

#Region " Factory Methods "
    ''' <summary>
    ''' Shadows the protected MarkDirty with a Friend one so the list's MarkAllDirty can force each
    ''' item to be saved.
    ''' </summary>
    Friend Shadows Sub MarkDirty()
        MyBase.MarkDirty()
    End Sub

    ''' <summary>
    ''' CreateChild runs Child_Create, so a new item gets a fresh id and starts active.
    ''' </summary>
    Private Shared Function NewObject() As ExtendedPropertyGroupTransactionType
        Return DataPortal.CreateChild(Of ExtendedPropertyGroupTransactionType)()
    End Function

    Public Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ExtendedPropertyGroupTransactionType
        Return DataPortal.FetchChild(Of ExtendedPropertyGroupTransactionType)(edr)
    End Function

    Private Sub New()
        ' IEditableObject handling is turned off so data binding does not open edit levels on this
        ' child.
        DisableIEditableObject = True
    End Sub
#End Region

#Region " Serialisation "

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Insert and update run the same merge call, and the procedure receives the current Id either
    ''' way.
    ''' </summary>
    Private Sub Child_Update(ByVal parent As ExtendedPropertyTemplateGroupItem)
        DoInsertUpdate(parent)
    End Sub


    Private Sub Child_Insert(ByVal parent As ExtendedPropertyTemplateGroupItem)
        DoInsertUpdate(parent)
    End Sub

    Protected Overrides Sub Child_Create()
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_IsActiveProperty, True)
        MyBase.Child_Create()
    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            LoadProperty(_IdProperty, .GetInteger("ExtendedPropertyTemplateItemId"))
            LoadProperty(_TemplateIdProperty, .GetInteger("ExtendedPropertyTemplateId"))
            ' Text is filled from the ObjectType column of the result set.
            LoadProperty(_TextProperty, .GetString("ObjectType"))
            LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
        End With
    End Sub

    Protected Overrides Sub Child_DeleteSelf()
        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' The log entry is written before the delete command runs, using the Id the object
            ' still holds.
            ApplicationLog.WriteEntry(Id, Me.GetType, ApplicationLogAction.Delete)
            Using cm As SqlCommand = mgr.Connection.CreateCommand

                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[admin].[deleteExtendedPropertyTemplateItem]"

                With cm.Parameters
                    .AddWithValue("@ExtendedPropertyTemplateItemId", Id)
                End With

                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Routes a parent-driven delete through the same procedure call as Child_DeleteSelf.
    ''' </summary>
    Protected Sub Child_Delete()
        Child_DeleteSelf()
    End Sub

    Private Sub DoInsertUpdate(ByVal parent As ExtendedPropertyTemplateGroupItem)
        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm As SqlCommand = mgr.Connection.CreateCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[admin].[mergeExtendedPropertyTemplateItem]"

                With cm.Parameters
                    .AddWithValue("@ExtendedPropertyTemplateId", Me.TemplateId)
                    .AddWithValue("@Name", parent.Name)
                    .AddWithValue("@Type", parent.Type)
                    ' SqlClient does not send a parameter whose value is Nothing. A missing
                    ' default is therefore passed as DBNull.Value so it reaches the procedure as
                    ' SQL NULL.
                    .AddWithValue("@DefaultValue", If(parent.DefaultValue Is Nothing, DBNull.Value, parent.DefaultValue))
                    .AddWithValue("@SortOrder", parent.SortOrder)
                    .AddWithValue("@FieldLength", parent.FieldLength)
                    .AddWithValue("@TabDescription", parent.TabDescription)
                    .AddWithValue("@IsActive", Me.IsActive)
                    ' This is an input-output parameter: the current Id is sent in, and whatever
                    ' the procedure writes back is reloaded as the Id. The object therefore ends
                    ' up holding the id the procedure returns, not necessarily the one from
                    ' GetNextId.
                    Dim idParameter As New SqlParameter("@ExtendedPropertyTemplateItemId", SqlDbType.Int)
                    idParameter.Direction = ParameterDirection.InputOutput
                    .Add(idParameter)
                    idParameter.Value = Me.Id

                    cm.ExecuteNonQuery()

                    LoadProperty(_IdProperty, CInt(idParameter.Value))

                End With

                ' This object's children are saved after its own row, with this object passed as
                ' their parent.
                FieldManager.UpdateChildren(Me)

                ' IsNew decides whether the log action is Create or Edit.
                ApplicationLog.WriteEntry(Id, Me.GetType, "Custom Fields", If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Edit))
            End Using
        End Using
    End Sub


#End Region

End Class
End Namespace
