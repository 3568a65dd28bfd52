' Represents one row of an activity search result. A row holds the id, activity number, subject, a
' formatted account, the creation time and an object kind derived from the row's activity type,
' plus a Selected flag the user can toggle. Rows are built only through GetObject, which has the
' data portal run Child_Fetch on the reader's current row. Every value except Selected is set with
' LoadProperty during the fetch and exposed read-only.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace ContactManagement.Transaction

    <Serializable()> _
    Public Class ActivityFinderInfo
        Inherits CalvefenGeneralBusinessBase(Of ActivityFinderInfo)

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
                               RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Backed by the ActivityId column loaded in Child_Fetch.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = _
                               RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)
        Public ReadOnly Property ObjectType As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        Public ReadOnly Property ObjectTypeName As String
            Get
                ' Uses the enum member name (format "g") passed through ToFriendlyName, so
                ' renaming an ObjectType member changes the displayed text.
                Return ObjectType.ToString("g").ToFriendlyName
            End Get
        End Property

        Private Shared ReadOnly _AccountProperty As PropertyInfo(Of String) = _
                               RegisterProperty(Of String)(Function(c) c.Account)
        Public ReadOnly Property Account As String
            Get
                Return GetProperty(_AccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = _
                               RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn As Nullable(Of DateTime)
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActivityNumberProperty As PropertyInfo(Of String) = _
                               RegisterProperty(Of String)(Function(c) c.ActivityNumber)
        Public ReadOnly Property ActivityNumber As String
            Get
                Return GetProperty(_ActivityNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _SubjectProperty As PropertyInfo(Of String) = _
                               RegisterProperty(Of String)(Function(c) c.Subject)
        Public ReadOnly Property Subject As String
            Get
                Return GetProperty(_SubjectProperty)
            End Get
        End Property

        Private Shared ReadOnly _SelectedProperty As PropertyInfo(Of Boolean) = _
                               RegisterProperty(Of Boolean)(Function(c) c.Selected)
        ''' <summary>
        ''' This is the only writable property. It uses SetProperty, which marks the object changed
        ''' and raises notifications, unlike the LoadProperty calls in the fetch.
        ''' </summary>
        Public Property Selected As Boolean
            Get
                Return GetProperty(_SelectedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_SelectedProperty, value)
            End Set
        End Property

#End Region

#Region " Shared Methods "

        Private Sub New()

        End Sub

        ''' <summary>
        ''' Called per row while the reader stays on that row; Child_Fetch reads the reader's
        ''' current position.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As ActivityFinderInfo
            Return DataPortal.FetchChild(Of ActivityFinderInfo)(dr)
        End Function

#End Region

#Region " DataAccess Methods "

        Private Overloads Sub Child_Fetch(ByVal dr As Core.Data.ExtendedSafeDataReader)

            With dr
                LoadProperty(_IdProperty, .GetInteger("ActivityId"))
                LoadProperty(_ActivityNumberProperty, .GetString("ActivityNumber"))
                LoadProperty(_SubjectProperty, .GetString("Subject"))
                ' The account text is built from the AccountCode and AccountName columns through
                ' the shared code-and-description formatter.
                LoadProperty(_AccountProperty, Commands.CommonCommands.FormatCodeAndDescription(.GetString("AccountCode"), .GetString("AccountName")))
                LoadProperty(_CreatedOnProperty, .GetValue("CreatedOn"))

                ' Maps each of Remark, PhoneCall, Email and Task to the ObjectType of the same
                ' name. Any other ActivityTypeId value falls to ObjectType.None, so ObjectTypeName
                ' then shows the None name.
                Select Case .GetEnum(Of ActivityType)("ActivityTypeId")
                    Case ActivityType.Remark
                        LoadProperty(_ObjectTypeProperty, ObjectType.Remark)
                    Case ActivityType.PhoneCall
                        LoadProperty(_ObjectTypeProperty, ObjectType.PhoneCall)
                    Case ActivityType.Email
                        LoadProperty(_ObjectTypeProperty, ObjectType.Email)
                    Case ActivityType.Task
                        LoadProperty(_ObjectTypeProperty, ObjectType.Task)
                    Case Else
                        LoadProperty(_ObjectTypeProperty, ObjectType.None)
                End Select

            End With

        End Sub

#End Region

    End Class

End Namespace
