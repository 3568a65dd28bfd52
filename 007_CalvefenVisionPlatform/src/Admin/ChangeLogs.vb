Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Admin

    ''' <summary>
    ''' Holds one table's change-log entry and the cut-off date for deleting its records. It is
    ''' built only through the two GetObject overloads, which run as CSLA child fetches. Its Id is
    ''' always -1, so entries are told apart by Name.
    ''' </summary>
    <Serializable()>
    Public Class ChangeLogs

        Inherits CalvefenGeneralBusinessBase(Of ChangeLogs)

#Region " Public Properties Overrides "
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Read-only, and set to -1 by both Child_Fetch overloads, so it never carries a database
        ''' key.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
#End Region

#Region " Public Properties "
        ' Represents the name of the parent table
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
        Public ReadOnly Property Name() As String
            Get
                Return GetProperty(_NameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Worked out from Name on every read through the ToFriendlyName extension, so it changes
        ''' whenever Name does and stores nothing of its own.
        ''' </summary>
        Public ReadOnly Property FriendlyName() As String
            Get
                Return Me.Name.ToFriendlyName
            End Get
        End Property

        'Keeps track of the date up to which the user wants to delete the records.
        Private Shared ReadOnly _DeleteUpToProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DeleteUpTo)
        Public Property DeleteUpTo() As Date
            Get
                Return GetProperty(_DeleteUpToProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_DeleteUpToProperty, value)
            End Set
        End Property

        'Keeps track if the delete operation has been confirmed.
        Private Shared ReadOnly _DeleteActionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DeleteAction)
        Public Property DeleteAction() As Boolean
            Get
                Return GetProperty(_DeleteActionProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_DeleteActionProperty, value)
            End Set
        End Property

#End Region

#Region " Constructors "
        ''' <summary>
        ''' Private, so instances come only from the factory methods. DisableIEditableObject is a
        ''' base-class flag set before any property is loaded.
        ''' </summary>
        Private Sub New()
            DisableIEditableObject = True
        End Sub
#End Region

#Region " Factory Methods "

#Region " GetObjects "
        ''' <summary>
        ''' DataPortal.FetchChild picks the Child_Fetch overload by argument type, so this call
        ''' reaches the reader overload and the string overload below reaches the name overload.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ChangeLogs
            Return DataPortal.FetchChild(Of ChangeLogs)(edr)
        End Function

        Friend Shared Function GetObject(ByVal ObjectType As String) As ChangeLogs
            Return DataPortal.FetchChild(Of ChangeLogs)(ObjectType)
        End Function
#End Region

        Private Overloads Sub Child_Fetch(ByVal ObjectType As String)
            LoadProperty(_IdProperty, -1)
            LoadProperty(_NameProperty, ObjectType)
            ' DeleteUpTo starts at the system date taken from the user default manager, so a
            ' cut-off the user leaves unchanged means "up to the current system date".
            LoadProperty(_DeleteUpToProperty, UserDefaultManager.GetManager.CM.SystemDate)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, -1)
            ' Reads RootParentTableName from the reader's current row without advancing it, so the
            ' caller must already have called Read.
            LoadProperty(_NameProperty, edr.GetString("RootParentTableName"))
            LoadProperty(_DeleteUpToProperty, UserDefaultManager.GetManager.CM.SystemDate)
        End Sub

#End Region

    End Class

End Namespace
