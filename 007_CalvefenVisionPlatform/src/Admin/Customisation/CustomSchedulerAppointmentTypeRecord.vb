Imports System.Drawing
Imports System.IO
Imports System.Linq.Expressions

Imports Csla

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Namespace Admin.Customisation
#Region " CustomSchedulerAppointmentTypeRecordList "
    ''' <summary>
    ''' Base for lists of scheduler records whose only editable value is each record's Include flag.
    ''' A subclass supplies UpdateRecords to save the selected Ids for one scheduler.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class CustomSchedulerAppointmentTypeRecordList(Of T As BusinessListBase(Of T, CustomSchedulerAppointmentTypeRecord))
        Inherits BusinessListBase(Of T, CustomSchedulerAppointmentTypeRecord)

#Region " Fields "

        ''' <summary>
        ''' The _ is read only.
        ''' </summary>
        Private _IsReadOnly As Boolean

#End Region

#Region " Properties "

        ''' <summary>
        ''' Gets or sets a value indicating whether this instance is read only.
        ''' </summary>
        ''' <value><c>true</c> if this instance is read only; otherwise, <c>false</c>.</value>
        Protected Property IsReadOnly As Boolean
            Get
                Return _IsReadOnly
            End Get
            Set(ByVal value As Boolean)
                _IsReadOnly = value
            End Set
        End Property

        ''' <summary>
        ''' Update Component Components
        ''' </summary>
        ''' <param name="CustomSchedulerId">Id of Scheduler to Update</param>
        ''' <remarks></remarks>
        Protected MustOverride Sub UpdateRecords(ByVal CustomSchedulerId As Integer)

#End Region

#Region " Collection Methods "

        ''' <summary>
        ''' Clears the items.
        ''' </summary>
        Protected Overrides Sub ClearItems()
            ' While IsReadOnly is True, every change to the list throws NotSupportedException,
            ' including the Add calls made during a fetch.
            If Me.IsReadOnly Then Throw New NotSupportedException()
            MyBase.ClearItems()
        End Sub

        ''' <summary>
        ''' Removes the item.
        ''' </summary>
        ''' <param name="index">The index.</param>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            If Me.IsReadOnly Then Throw New NotSupportedException()
            MyBase.RemoveItem(index)
        End Sub

        ''' <summary>
        ''' Inserts the item.
        ''' </summary>
        ''' <param name="index">The index.</param>
        ''' <param name="item">The item.</param>
        Protected Overrides Sub InsertItem(index As Integer, item As CustomSchedulerAppointmentTypeRecord)
            If Me.IsReadOnly Then Throw New NotSupportedException()
            MyBase.InsertItem(index, item)
        End Sub

        ''' <summary>
        ''' Adds the new core.
        ''' </summary>
        ''' <returns>Added New Item</returns>
        Protected Overrides Function AddNewCore() As Object
            If Me.IsReadOnly Then Throw New NotSupportedException()
            Return MyBase.AddNewCore()
        End Function
#End Region

#Region " Constructor "

        ''' <summary>
        ''' Prevents a default instance of the <see cref="CustomSchedulerAppointmentTypeRecordList"/> class from being created.
        ''' </summary>
        Protected Sub New()
            ' Lists start read-only, so a fetch must set IsReadOnly to False before adding records
            ' and set it back afterwards.
            Me.IsReadOnly = True
        End Sub

#End Region

        ''' <summary>
        ''' Doesn't update the list but Cascades to Items
        ''' </summary>
        Protected Overrides Sub Child_Update(ParamArray parameters() As Object)

            ' List-changed events are switched off while records are saved. The Finally block
            ' restores them even if UpdateRecords throws.
            Dim RaiseEvents = Me.RaiseListChangedEvents
            Me.RaiseListChangedEvents = False

            ' DeletedList is emptied because UpdateRecords writes the whole selection at once,
            ' never item by item. parameters(0) must be the parent CustomScheduler: any other
            ' first argument fails the cast, and an empty array fails on the index.
            Try
                '--Reset Deleted Items
                DeletedList.Clear()

                '--Update Child Components
                UpdateRecords(CType(parameters(0), CustomScheduler).Id)

            Finally
                Me.RaiseListChangedEvents = RaiseEvents
            End Try
        End Sub

        ''' <summary>
        ''' Gets the ids.
        ''' </summary>
        ''' <returns></returns>
        Protected Function GetIds() As List(Of Integer)
            ' Only records with Include set are returned, and their Ids keep list order. When
            ' nothing is included the result is an empty list, not Nothing.
            Return (From obj In Me Where obj.Include).ToList.ConvertAll(Function(obj) obj.Id)
        End Function


    End Class

#End Region

#Region " CustomSchedulerInfo "


    ''' <summary> CustomSchedulerInfo Object </summary>
    <Serializable()>
    Public Class CustomSchedulerInfo
        Inherits CalvefenReadOnlyBase(Of CustomSchedulerInfo)
        Implements IDisposable
#Region " Fields "
        Private _Id As Integer
        Private _Description As String
        Private _Tooltip As String
        Private _Caption As String
        Private _Active As Boolean
        Private _AppointmentType As String
        Private _AppointmentTypeEnum As SchedulerAppointmentType
        Private _ResourceType As String
        Private _StaffType As String
        Private _JobType As String
        Private _ServiceRequestType As String
        Private _Image As Image
        Private _LargeImage As Image
        Private _SortOrder As Integer
#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the id.
        ''' </summary>
        ''' <value>The id.</value>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        ''' <summary>
        ''' Gets the description.
        ''' </summary>
        ''' <value>The description.</value>
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        ''' <summary>
        ''' Gets the tooltip.
        ''' </summary>
        ''' <value>The tooltip.</value>
        Public ReadOnly Property Tooltip() As String
            Get
                Return _Tooltip
            End Get
        End Property

        ''' <summary>
        ''' Gets the caption.
        ''' </summary>
        ''' <value>The caption.</value>
        Public ReadOnly Property Caption As String
            Get
                Return _Caption
            End Get
        End Property

        ''' <summary>
        ''' Gets the active.
        ''' </summary>
        ''' <value>The active.</value>
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property

        ''' <summary>
        ''' Gets the type of the appointment.
        ''' </summary>
        ''' <value>The type of the appointment.</value>
        Public ReadOnly Property AppointmentType As String
            Get
                Return _AppointmentType
            End Get
        End Property
        ''' <summary>
        ''' Gets the type of the appointment.
        ''' </summary>
        ''' <value>The type of the appointment_ enum.</value>
        Public ReadOnly Property AppointmentTypeEnum As SchedulerAppointmentType
            Get
                Return _AppointmentTypeEnum
            End Get
        End Property

        ''' <summary>
        ''' Gets the type of the resource.
        ''' </summary>
        ''' <value>The type of the resource.</value>
        Public ReadOnly Property ResourceType As String
            Get
                Return _ResourceType
            End Get
        End Property

        ''' <summary>
        ''' Gets the type of the staff.
        ''' </summary>
        ''' <value>The type of the staff.</value>
        Public ReadOnly Property StaffType As String
            Get
                Return _StaffType
            End Get
        End Property

        ''' <summary>
        ''' Gets the type of the job.
        ''' </summary>
        ''' <value>The type of the job.</value>
        Public ReadOnly Property JobType As String
            Get
                Return _JobType
            End Get
        End Property

        ''' <summary>
        ''' Gets the type of the service request.
        ''' </summary>
        ''' <value>The type of the service request.</value>
        Public ReadOnly Property ServiceRequestType As String
            Get
                Return _ServiceRequestType
            End Get
        End Property

        ''' <summary>
        ''' Gets the image.
        ''' </summary>
        ''' <value>The image.</value>
        Public ReadOnly Property Image As Image
            Get
                Return _Image
            End Get
        End Property

        ''' <summary>
        ''' Gets the large image.
        ''' </summary>
        ''' <value>The large image.</value>
        Public ReadOnly Property LargeImage As Image
            Get
                Return _LargeImage
            End Get

        End Property

        ''' <summary>
        ''' Gets the index of the sort.
        ''' </summary>
        ''' <value>The index of the sort.</value>
        Public ReadOnly Property SortOrder As Integer
            Get
                Return _SortOrder
            End Get
        End Property
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Each row is fetched through the data portal as its own object, with the open reader as
        ''' the criteria. The reader must already be positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CustomSchedulerInfo
            Return DataPortal.Fetch(Of CustomSchedulerInfo)(edr)
        End Function

#End Region

#Region " Construction "

        Private Sub New()
            '--Force Factory Use
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal edr As ExtendedSafeDataReader)
            _Id = edr.GetInteger("CustomSchedulerId")
            _Description = edr.GetString("Description")
            _Caption = edr.GetString("Caption")
            _Active = edr.GetBoolean("IsActive")
            _AppointmentTypeEnum = edr.GetEnum(Of SchedulerAppointmentType)("AppointmentType")
            ' AppointmentTypeEnum keeps the raw enum for comparisons, because AppointmentType
            ' holds only the friendly display text.
            _AppointmentType = _AppointmentTypeEnum.ToString.ToFriendlyName
            ' These four types are kept only as display text; their enum values are not stored.
            _ResourceType = edr.GetEnum(Of SchedulerResourceType)("ResourceType").ToString.ToFriendlyName
            _JobType = edr.GetEnum(Of JobAppointmentType)("JobType").ToString.ToFriendlyName
            _ServiceRequestType = edr.GetEnum(Of ServiceRequestAppointmentType)("ServiceRequestType").ToString.ToFriendlyName
            _StaffType = edr.GetEnum(Of StaffResourceType)("StaffType").ToString.ToFriendlyName
            _Tooltip = edr.GetString("Tooltip")
            _SortOrder = edr.GetInteger("SortOrder")

            '--Image
            If Not edr.IsDBNull("Icon") Then
                ' Image.FromStream needs its stream for as long as the image lives, so the
                ' MemoryStream is not closed here.
                Dim t = System.Drawing.Image.FromStream(New MemoryStream(CType(edr.GetValue("Icon"), Byte())))
                ' An icon that is already 32x32 is used as it is, and any other size is scaled
                ' into a new bitmap. A 48x48 icon gives a 32x32 copy here and a 16x16 copy below.
                ' A 16x16 icon is kept for Image and scaled up to 32x32 for LargeImage.
                _LargeImage = If(t.Width = 32 AndAlso t.Height = 32, t, New Bitmap(t, 32, 32))
                _Image = If(t.Width = 16 AndAlso t.Height = 16, t, New Bitmap(t, 16, 16))
                If _LargeImage IsNot t AndAlso _Image IsNot t Then t.Dispose()
            Else
                '--Load Default Image Based On Appointment Type
                If AppointmentTypeEnum = SchedulerAppointmentType.Job Then
                    _LargeImage = My.Resources.JobScheduler32
                    _Image = My.Resources.JobScheduler16
                ElseIf AppointmentTypeEnum = SchedulerAppointmentType.ServiceRequest Then
                    _LargeImage = My.Resources.ServiceRequestScheduler32
                    _Image = My.Resources.ServiceRequestScheduler16
                Else
                    _LargeImage = My.Resources.CustomScheduler32
                    _Image = My.Resources.CustomScheduler16
                End If
            End If
        End Sub

#End Region

#Region "IDisposable Support"

        Private disposedValue As Boolean ' To detect redundant calls

        ''' <summary>
        ''' Releases unmanaged and - optionally - managed resources.
        ''' </summary>
        ''' <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' A second Dispose call does nothing. Both images are set to Nothing, so the
            ' properties return Nothing after disposal.
            If Not Me.disposedValue Then

                '--Dispose of managed resources.
                If disposing Then
                    ' This also disposes the default My.Resources images. When an icon matched one
                    ' size exactly, it disposes the loaded image itself.
                    If (Me.Image IsNot Nothing) Then
                        Me.Image.Dispose()
                        Me._Image = Nothing
                    End If

                    If (Me.LargeImage IsNot Nothing) Then
                        Me.LargeImage.Dispose()
                        Me._LargeImage = Nothing
                    End If
                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        ''' <summary>
        ''' Releases unmanaged and - optionally - managed resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            '--Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Custom Scheduler Info List
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CustomSchedulerInfoList
        Inherits CalvefenReadOnlyListBase(Of CustomSchedulerInfoList, CustomSchedulerInfo)

#Region " Factory Methods "
        Private Sub New()
            '--Force Factory Use
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads every custom scheduler, active or not, ordered by SortOrder ascending. Rows with
        ''' equal SortOrder come back in no fixed order.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            ' Add is refused while the list is read-only, so the list is opened for the load and
            ' closed again at the end.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * 
                                FROM {0}
                               ORDER BY {1} ASC",
                                                                       "[admin].[CustomScheduler]",
                                                                       "SortOrder")

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While edr.Read()
                            Add(CustomSchedulerInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
#End Region

#Region " CustomSchedulerAppointmentTypeRecord "
    ''' <summary>
    ''' Custom Scheduler Appointment Type Record
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CustomSchedulerAppointmentTypeRecord
        Inherits CalvefenGeneralBusinessBase(Of CustomSchedulerAppointmentTypeRecord)

#Region " Business Methods "

#Region " Properties and Methods "

#Region " Fields "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Include is the only value a user can change. SetProperty marks the record dirty when the
        ''' value changes, so the parent list gets saved.
        ''' </summary>
        Public Property Include As Boolean
            Get
                Return GetProperty(_IncludeProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeProperty, value)
            End Set
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Every property name currently falls through to the base rule.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Select Case propertyName
                Case Else
                    Return MyBase.CanWriteProperty(propertyName)
            End Select
        End Function

        ''' <summary> Override this method to add your business rules.</summary>
        Protected Overrides Sub AddBusinessRules()
            ''' add validation rules
            Call MyBase.AddBusinessRules()

        End Sub

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary> Private constructor.</summary>
        Private Sub New()
            ''' require use of factory methods
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' FetchChild marks the record as a child, so it is saved through its parent list rather
        ''' than on its own.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CustomSchedulerAppointmentTypeRecord
            Return DataPortal.FetchChild(Of CustomSchedulerAppointmentTypeRecord)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary> Loads the instance related values.</summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("Id"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                ' Include comes from the result row, so the stored procedure decides which records
                ' start selected for the scheduler.
                LoadProperty(_IncludeProperty, .GetBoolean("Include"))
            End With
        End Sub

#End Region

#End Region

    End Class

#End Region

#Region " CustomSchedulerJobAppointmentTypeRecordList "

    ''' <summary>
    ''' Custom Scheduler Job Appointment Type Record List
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CustomSchedulerJobAppointmentTypeRecordList
        Inherits CustomSchedulerAppointmentTypeRecordList(Of CustomSchedulerJobAppointmentTypeRecordList)

#Region " Factory Methods "
        Private Sub New()
            '--Force Factory Method
        End Sub

        ''' <summary>
        ''' Runs Child_Fetch with the scheduler Id and job type as its arguments.
        ''' </summary>
        Friend Shared Function GetList(ByVal CustomSchedulerId As Integer, ByVal JobType As JobAppointmentType) As CustomSchedulerJobAppointmentTypeRecordList
            Return DataPortal.FetchChild(Of CustomSchedulerJobAppointmentTypeRecordList)(CustomSchedulerId, JobType)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' IsReadOnly is lifted only for the load, and list-changed events stay off until all rows
        ''' are added.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal CustomSchedulerId As Integer, ByVal JobType As JobAppointmentType)
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[getCustomSchedulerJobAppointmentTypeRecords]"
                    cmd.Parameters.AddWithValue("@CustomSchedulerId", CustomSchedulerId)
                    cmd.Parameters.AddWithValue("@JobAppointmentType", JobType)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While edr.Read()
                            Add(CustomSchedulerAppointmentTypeRecord.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

        Protected Overrides Sub UpdateRecords(ByVal CustomSchedulerId As Integer)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[mergeCustomSchedulerAppointmentTypeRecord]"
                    cmd.Parameters.AddWithValue("@CustomSchedulerId", CustomSchedulerId)
                    ' The appointment type is fixed to Job here. The selected Ids go as one table
                    ' parameter, so the whole selection for the scheduler is sent in a single
                    ' call.
                    cmd.Parameters.AddWithValue("@AppointmentType", SchedulerAppointmentType.Job)
                    cmd.Parameters.AddTableParameter("@RecordIds", GetIds)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region


    End Class

#End Region

End Namespace
