' Read-only list of reminder summaries for one parent object, selected by reminder type and parent
' id. GetList and GetListAsync both wrap the two values in a private criteria class and hand it to
' the data portal, the first synchronously and the second with a callback. DataPortal_Fetch then
' queries the Reminder table and builds one ReminderInfo per row from the same open reader.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla.Data

Namespace Common

    ''' <summary>
    ''' List of reminders attached to an object
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ReminderInfoList
        Inherits CalvefenReadOnlyListBase(Of ReminderInfoList, ReminderInfo)

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        Public Shared Function GetList(ByVal type As Enumerations.ReminderType, ByVal parentId As Integer) As ReminderInfoList
            Return DataPortal.Fetch(Of ReminderInfoList)(New ReminderCriteria(type, parentId))
        End Function

        ''' <summary>
        ''' Returns at once. The list or the error arrives later through the DataPortalResult passed
        ''' to callback.
        ''' </summary>
        Public Shared Sub GetListAsync(ByVal type As Enumerations.ReminderType, ByVal parentId As Integer, ByVal callback As EventHandler(Of DataPortalResult(Of ReminderInfoList)))
            DataPortal.BeginFetch(Of ReminderInfoList)(New ReminderCriteria(type, parentId), callback)
        End Sub
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Carries the type and parent id pair to DataPortal_Fetch. It is serializable so the data
        ''' portal can move it along with the request.
        ''' </summary>
        <Serializable()> _
        Private Class ReminderCriteria
            Inherits CriteriaBase

            Private _type As Enumerations.ReminderType
            Public ReadOnly Property Type() As Enumerations.ReminderType
                Get
                    Return _type
                End Get
            End Property

            Private _parentId As Integer
            Public ReadOnly Property ParentId() As Integer
                Get
                    Return _parentId
                End Get
            End Property

            Public Sub New(ByVal type As Enumerations.ReminderType, ByVal parentId As Integer)
                _type = type
                _parentId = parentId
            End Sub

        End Class

        Private Sub DataPortal_Fetch(ByVal criteria As ReminderCriteria)
            ' The list is read-only to callers, so it is opened for Add during the load and closed
            ' again at the end. Change notifications are paused meanwhile, so the load raises no
            ' per-item ListChanged events.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using _ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using _cmd = _ctx.Connection.CreateCommand
                    _cmd.CommandType = CommandType.Text
                    ' Only table and column names go through String.Format; both filter values are
                    ' bound as parameters. The enum is sent as its integer value: a type with
                    ' value 3 and parent 42 matches rows with ReminderTypeId 3 and ObjectId 42.
                    _cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ReminderType AND {2} = @ObjectId", "[cm].[Reminder]", "ReminderTypeId", "ObjectId")
                    _cmd.Parameters.AddWithValue("@ReminderType", Convert.ToInt32(criteria.Type))
                    _cmd.Parameters.AddWithValue("@ObjectId", Convert.ToInt32(criteria.ParentId))
                    Using _dr As New ExtendedSafeDataReader(_cmd.ExecuteReader)
                        While _dr.Read
                            ' Each ReminderInfo reads the row the reader is positioned on, so it
                            ' must be created inside this Read loop.
                            Me.Add(ReminderInfo.GetObject(_dr))
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region
    End Class
End Namespace
