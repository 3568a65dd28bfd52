' Loads the reminders of one type that belong to one host object. GetList wraps the object id and
' reminder type in a private criteria object and calls the data portal, which runs
' DataPortal_Fetch. That method queries the ReminderExpanded view and turns each returned row into
' a ReminderInfo. The column list it selects must cover every column ReminderInfo.Child_Fetch
' reads.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common.Enquiry

<Serializable()> _
Public Class ReminderInfoList
    Inherits CalvefenReadOnlyListBase(Of ReminderInfoList, ReminderInfo)

#Region " Business Methods "

#End Region

#Region " Authorization Computations "

    Private Sub New()
        'require use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Return collection of reminders matching the criteria specified
    ''' </summary>
    ''' <param name="ObjectId">ObjectId from host object</param>
    ''' <param name="type">Type of Reminder to be returned</param>
    ''' <remarks></remarks>
    Friend Shared Function GetList(ByVal ObjectId As Integer, _
                                   ByVal type As ReminderType) As ReminderInfoList
        ' Friend, so only code in this assembly can request the list.
        Return DataPortal.Fetch(Of ReminderInfoList)(New ReminderCriteria(ObjectId, type))
    End Function

#End Region

#Region " Nexted Structures "

    ''' <summary>
    ''' Serializable so the data portal can carry the object id and reminder type to wherever the
    ''' fetch runs.
    ''' </summary>
    <Serializable()> _
    Private Class ReminderCriteria

        Private _objectId As Integer
        Private _type As ReminderType

        Public ReadOnly Property ObjectId() As Integer
            Get
                Return _objectId
            End Get
        End Property

        Public ReadOnly Property Type() As ReminderType
            Get
                Return _type
            End Get
        End Property

        Public Sub New(ByVal ObjectId As Integer, _
                       ByVal type As ReminderType)

            _objectId = ObjectId
            _type = type

        End Sub

    End Class

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Returns a collection of reminders matching the criteria provided.
    ''' </summary>
    ''' <param name="criteria">The host object id and reminder type to return reminders for</param>
    ''' <remarks>Uses only the Company database connection manager</remarks>
    Private Sub DataPortal_Fetch(ByVal criteria As ReminderCriteria)

        ' Loading needs the list writable with change events muted; both are restored once all
        ' rows are added.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using manager As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command As SqlClient.SqlCommand = manager.Connection.CreateCommand

                command.CommandType = System.Data.CommandType.Text
                ' Selects exactly the four columns ReminderInfo reads, filtered by host object and
                ' reminder type through parameters.
                command.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4} WHERE {5}=@ObjectId AND {6}=@ReminderType", _
                                                     "ReminderId", _
                                                     "Description", _
                                                     "DueDate", _
                                                     "IsComplete", _
                                                     "[cm].[ReminderExpanded]", _
                                                     "ObjectId", _
                                                     "ReminderTypeId")

                ' Define Parameters
                command.Parameters.AddWithValue("@ObjectId", criteria.ObjectId)
                ' The enum is sent as its integer value so it can be compared with the
                ' ReminderTypeId column.
                command.Parameters.AddWithValue("@ReminderType", Convert.ToInt32(criteria.Type))

                Using edr As New ExtendedSafeDataReader(command.ExecuteReader)
                    ' Each row becomes one child item, so an empty result gives an empty list.
                    While edr.Read
                        Me.Add(ReminderInfo.GetObject(edr))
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
