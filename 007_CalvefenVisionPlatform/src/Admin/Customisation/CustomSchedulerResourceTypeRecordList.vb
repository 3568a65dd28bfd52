' Holds lists of custom-scheduler records that are filled from stored procedures and saved by
' sending the Ids of the included records to a merge procedure. The generic base keeps the list
' closed to adds, inserts, removals and clears while its read-only flag is set. The constructor
' sets that flag, and each Child_Fetch lowers it only while rows are being added. On save,
' Child_Update reads the Id of the parent CustomScheduler and passes it to the subclass's
' UpdateRecords, which uses GetIds to build a table parameter.
Imports Csla

Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Admin.Customisation

  <Serializable()> _
  Public MustInherit Class CustomSchedulerResourceTypeRecordList(Of T As Csla.BusinessListBase(Of T, CustomSchedulerResourceTypeRecord))
    Inherits Csla.BusinessListBase(Of T, CustomSchedulerResourceTypeRecord)

    ''' <summary>
    ''' Backing field for IsReadOnly; the constructor sets it to True, so membership changes only
    ''' while a fetch has cleared it.
    ''' </summary>
    Private _IsReadOnly As Boolean

#Region " Properties "

    Protected Property IsReadOnly() As Boolean
      Get
        Return _IsReadOnly
      End Get
      Set(ByVal Value As Boolean)
        _IsReadOnly = Value
      End Set
    End Property

#End Region

#Region " Base Overrides "

    ''' <summary>
    ''' Every membership-changing override throws NotSupportedException while IsReadOnly is True, so
    ''' callers cannot add, insert, remove or clear items after a fetch.
    ''' </summary>
    Protected Overrides Sub ClearItems()
      If IsReadOnly Then Throw New NotSupportedException()
      MyBase.ClearItems()
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
      If IsReadOnly Then Throw New NotSupportedException()
      MyBase.RemoveItem(index)
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As CustomSchedulerResourceTypeRecord)
      If IsReadOnly Then Throw New NotSupportedException()
      MyBase.InsertItem(index, item)
    End Sub

    ''' <summary>
    ''' Covers adds made through data binding, which reach the list through AddNewCore rather than
    ''' InsertItem.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
      If IsReadOnly Then Throw New NotSupportedException()
      Return MyBase.AddNewCore()
    End Function

#End Region

#Region " Constructors "

    Protected Sub New()
      IsReadOnly = True
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' parameters(0) must be the parent CustomScheduler; any other type makes CType throw, and an
    ''' empty array fails on the index. DeletedList is cleared and nothing is deleted one by one,
    ''' because the merge call receives the whole included set. List-changed events are off during
    ''' the save, and the Finally block restores the caller's setting even if the update throws.
    ''' </summary>
    Protected Overrides Sub Child_Update(ParamArray parameters() As Object)
      Dim OriginalFireEvents As Boolean = RaiseListChangedEvents
      RaiseListChangedEvents = False
      Try
        DeletedList.Clear()
        UpdateRecords(CType(parameters(0), CustomScheduler).Id)
      Finally
        RaiseListChangedEvents = OriginalFireEvents
      End Try
    End Sub

    ''' <summary>
    ''' Receives the parent scheduler's Id and must persist the list's included records for that
    ''' scheduler.
    ''' </summary>
    Protected MustOverride Sub UpdateRecords(ByVal CustomSchedulerId As Integer)

    ''' <summary>
    ''' Example: records with Ids 4, 7 and 9, where only 4 and 9 have Include set, give {4, 9}. An
    ''' empty list, or one with nothing included, gives an empty list.
    ''' </summary>
    Protected Function GetIds() As List(Of Integer)
      Dim Included As List(Of CustomSchedulerResourceTypeRecord) = Me.Where(Function(obj) obj.Include).ToList()
      Return Included.ConvertAll(Of Integer)(Function(obj As CustomSchedulerResourceTypeRecord) obj.Id)
    End Function

#End Region

  End Class

  <Serializable()> _
  Public NotInheritable Class CustomSchedulerServiceRequestAppointmentTypeRecordList
    Inherits CustomSchedulerAppointmentTypeRecordList(Of CustomSchedulerServiceRequestAppointmentTypeRecordList)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' DataPortal.FetchChild creates the list through the private constructor and routes these same
    ''' two arguments to Child_Fetch.
    ''' </summary>
    Friend Shared Function GetList(ByVal CustomSchedulerId As Integer, ByVal ServiceRequestType As ServiceRequestAppointmentType) As CustomSchedulerServiceRequestAppointmentTypeRecordList
      Return DataPortal.FetchChild(Of CustomSchedulerServiceRequestAppointmentTypeRecordList)(CustomSchedulerId, ServiceRequestType)
    End Function

    ''' <summary>
    ''' Clears the read-only flag so Add can reach InsertItem, and adds one record per row returned.
    ''' It then sets the flag again and turns list-changed events back on.
    ''' </summary>
    Private Sub Child_Fetch(ByVal CustomSchedulerId As Integer, ByVal ServiceRequestType As ServiceRequestAppointmentType)
      IsReadOnly = False

      RaiseListChangedEvents = False
      Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[admin].[getCustomSchedulerServiceRequestAppointmentTypeRecords]"

          cmd.Parameters.AddWithValue("@CustomSchedulerId", CustomSchedulerId)
          cmd.Parameters.AddWithValue("@ServiceRequestAppointmentType", ServiceRequestType)

          Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            Do While sdr.Read
              Me.Add(CustomSchedulerAppointmentTypeRecord.GetObject(sdr))
            Loop
          End Using
        End Using
      End Using
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' Sends the included Ids as a table parameter, with the appointment type fixed to
    ''' ServiceRequest for every row of this list.
    ''' </summary>
    Protected Overrides Sub UpdateRecords(ByVal CustomSchedulerId As Integer)
      Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[admin].[mergeCustomSchedulerAppointmentTypeRecord]"
          cmd.Parameters.AddWithValue("@CustomSchedulerId", CustomSchedulerId)
          cmd.Parameters.AddWithValue("@AppointmentType", SchedulerAppointmentType.ServiceRequest)
          cmd.Parameters.AddTableParameter("@RecordIds", GetIds())
          cmd.ExecuteNonQuery()
        End Using
      End Using
    End Sub

  End Class

  <Serializable()> _
  Public NotInheritable Class CustomSchedulerStaffResourceTypeRecordList
    Inherits CustomSchedulerResourceTypeRecordList(Of CustomSchedulerStaffResourceTypeRecordList)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' DataPortal.FetchChild creates the list through the private constructor and routes the
    ''' scheduler Id and staff type to Child_Fetch.
    ''' </summary>
    Friend Shared Function GetList(ByVal CustomSchedulerId As Integer, ByVal StaffType As StaffResourceType) As CustomSchedulerStaffResourceTypeRecordList
      Return DataPortal.FetchChild(Of CustomSchedulerStaffResourceTypeRecordList)(CustomSchedulerId, StaffType)
    End Function

    ''' <summary>
    ''' Works like the service-request fetch, but filters by StaffResourceType and builds each item
    ''' with CustomSchedulerResourceTypeRecord.GetObject.
    ''' </summary>
    Private Sub Child_Fetch(ByVal CustomSchedulerId As Integer, ByVal StaffType As StaffResourceType)
      IsReadOnly = False

      RaiseListChangedEvents = False
      Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[admin].[getCustomSchedulerStaffResourceTypeRecords]"

          cmd.Parameters.AddWithValue("@CustomSchedulerId", CustomSchedulerId)
          cmd.Parameters.AddWithValue("@StaffResourceType", StaffType)

          Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            Do While sdr.Read
              Me.Add(CustomSchedulerResourceTypeRecord.GetObject(sdr))
            Loop
          End Using
        End Using
      End Using
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' Sends the Ids that GetIds returns, with the resource type fixed to Staff, so the merge
    ''' procedure receives the whole included set in one call.
    ''' </summary>
    Protected Overrides Sub UpdateRecords(ByVal CustomSchedulerId As Integer)
      Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[admin].[mergeCustomSchedulerResourceTypeRecord]"
          cmd.Parameters.AddWithValue("@CustomSchedulerId", CustomSchedulerId)
          cmd.Parameters.AddWithValue("@ResourceType", SchedulerResourceType.Staff)
          cmd.Parameters.AddTableParameter("@RecordIds", GetIds())
          cmd.ExecuteNonQuery()
        End Using
      End Using
    End Sub

  End Class

End Namespace
