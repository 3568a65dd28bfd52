' Base for editable business objects that adds a lazily created defaults helper and read-only
' creation and modification audit values to the general business base. The audit fields are
' protected, so derived classes fill them, and this class only exposes them through
' ICreationAudit.
Namespace Core
<Serializable()>
Public MustInherit Class CalvefenBusinessBase(Of T As CalvefenBusinessBase(Of T))
    Inherits CalvefenGeneralBusinessBase(Of T)
    Implements ICreationAudit

    Private Shared ReadOnly _DefaultsProperty As Csla.PropertyInfo(Of Common.DefaultManager) = RegisterProperty(Of Common.DefaultManager)(Function(c) c.Defaults)

    Protected _CreatedBy As String = ""
    ''' <summary>
    ''' Both timestamps start at construction time and keep that value until a derived class assigns
    ''' them, so an object that has not been filled reports the moment it was built.
    ''' </summary>
    Protected _CreationDateTime As Date = Date.Now

    Protected _LastModifiedBy As String = ""
    Protected _LastModifiedDateTime As Date = Date.Now

    Protected Sub New()
        MyBase.New()

    End Sub

    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property Defaults As Common.DefaultManager
        Get
            ' The helper is created on first read rather than in the constructor; LoadProperty
            ' stores it without marking the object dirty.
            If FieldManager.FieldExists(_DefaultsProperty) = False Then
                LoadProperty(_DefaultsProperty, New Common.DefaultManager)
            End If
            Return GetProperty(_DefaultsProperty)
        End Get
    End Property

    Public ReadOnly Property CreatedBy() As String Implements ICreationAudit.CreatedBy
        Get
            Return _CreatedBy
        End Get
    End Property

    Public ReadOnly Property CreatedOn() As Date Implements ICreationAudit.CreatedOn
        Get
            Return _CreationDateTime
        End Get
    End Property

    Public ReadOnly Property LastModifiedBy() As String Implements ICreationAudit.LastModifiedBy
        Get
            Return _LastModifiedBy

        End Get

    End Property

    Public ReadOnly Property LastModifiedOn() As Date Implements ICreationAudit.LastModifiedOn
        Get
            Return _LastModifiedDateTime
        End Get
    End Property

End Class
End Namespace
