' Holds a read-only snapshot of one scheduler: its date window, caption, icons, type settings and
' the job, service request, resource, label, status and appointment lists shown in it. A concrete
' subclass runs its own query and hands the reader to OnFetch. OnFetch fills these fields from a
' fixed sequence of result sets and stamps the read time. The generic parameter is the concrete
' subclass itself, so the shared permission helpers check rights against that subclass's type
' name. The abstract instance members let each subclass supply its own refresh test and per-item
' permission checks.
Imports System.Security.Principal
Imports Csla
Imports System.ComponentModel
Imports System.Drawing
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Interface
Imports Calvefen.Vision.Platform.Core.Exception
Imports System.IO
Namespace Common
  ''' <summary>
  ''' T must be the deriving class itself, so GetType(T) in the shared helpers resolves to the
  ''' concrete scheduler type.
  ''' </summary>
  <Serializable()> _
  Public MustInherit Class AppointmentScheduler(Of T As AppointmentScheduler(Of T))
    Inherits Core.CalvefenReadOnlyBase(Of T)
    Implements IAppointmentScheduler


#Region "Business Properties and Methods"
#Region "Properties"

        ''' <summary>
        ''' _StartDate and _EndDate bound the window whose data was loaded; _LastRead records when
        ''' OnFetch ran and is the time a refresh check compares against.
        ''' </summary>
        Protected _StartDate As Date
        Protected _EndDate As Date
        Protected _LastRead As Date
        Protected _Caption As String
        ''' <summary>
        ''' When built from a stored icon, _Image is 16x16 and _LargeImage is 32x32; both stay
        ''' Nothing for appointment types that have no default icon.
        ''' </summary>
        Protected _Image As Image
        Protected _LargeImage As Image
        Protected _AppointmentType As SchedulerAppointmentType
        Protected _JobType As JobAppointmentType
        Protected _ServiceRequestType As ServiceRequestAppointmentType
        Protected _ResourceType As SchedulerResourceType
        Protected _StaffType As StaffResourceType
        ''' <summary>
        ''' These lists are set in OnFetch and remain Nothing until it has run.
        ''' </summary>
        Protected _Jobs As SchedulerJobInfoList
        Protected _ServiceRequests As SchedulerServiceRequestInfoList
        Protected _Resources As SchedulerResourceInfoList
        Protected _Labels As SchedulerLabelInfoList
        Protected _Statuses As SchedulerStatusInfoList
        Protected _Appointments As SchedulerAppointmentList

    Public Overridable ReadOnly Property Caption() As String Implements IAppointmentScheduler.Caption
        Get
            Return _Caption
        End Get
    End Property
    Public Overridable ReadOnly Property Image() As Drawing.Image Implements IAppointmentScheduler.Image
        Get
            Return _Image
        End Get
    End Property
    Public Overridable ReadOnly Property LargeImage() As Drawing.Image Implements IAppointmentScheduler.LargeImage
        Get
            Return _LargeImage
        End Get
    End Property
    Public ReadOnly Property AppointmentType() As SchedulerAppointmentType Implements IAppointmentScheduler.AppointmentType
        Get
            Return _AppointmentType
        End Get
    End Property
    Public ReadOnly Property JobType() As JobAppointmentType Implements IAppointmentScheduler.JobType
        Get
            Return _JobType
        End Get
    End Property
    Public ReadOnly Property ServiceRequestType() As ServiceRequestAppointmentType Implements IAppointmentScheduler.ServiceRequestType
        Get
            Return _ServiceRequestType
        End Get
    End Property
    Public ReadOnly Property ResourceType() As SchedulerResourceType Implements IAppointmentScheduler.ResourceType
        Get
            Return _ResourceType
        End Get
    End Property
    Public ReadOnly Property StaffType() As StaffResourceType Implements IAppointmentScheduler.StaffType
        Get
            Return _StaffType
        End Get
    End Property
    Public ReadOnly Property Jobs() As SchedulerJobInfoList Implements IAppointmentScheduler.Jobs
        Get
            Return _Jobs
        End Get
    End Property
    Public ReadOnly Property ServiceRequests() As SchedulerServiceRequestInfoList Implements IAppointmentScheduler.ServiceRequests
        Get
            Return _ServiceRequests
        End Get
    End Property
    Public ReadOnly Property Resources() As SchedulerResourceInfoList Implements IAppointmentScheduler.Resources
        Get
            Return _Resources
        End Get
    End Property
    Public ReadOnly Property Labels() As SchedulerLabelInfoList Implements IAppointmentScheduler.Labels
        Get
            Return _Labels
        End Get
    End Property
    Public ReadOnly Property Statuses() As SchedulerStatusInfoList Implements IAppointmentScheduler.Statuses
        Get
            Return _Statuses
        End Get
    End Property
    Public ReadOnly Property Appointments() As SchedulerAppointmentList Implements IAppointmentScheduler.Appointments
        Get
            Return _Appointments
        End Get
    End Property
    Public ReadOnly Property StartDate() As Date Implements IAppointmentScheduler.StartDate
        Get
            Return _StartDate
        End Get
    End Property
    Public ReadOnly Property EndDate() As Date Implements IAppointmentScheduler.EndDate
        Get
            Return _EndDate
        End Get
    End Property
    Public ReadOnly Property LastRead() As Date Implements IAppointmentScheduler.LastRead
        Get
            Return _LastRead
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Each subclass decides how to tell whether the data behind this snapshot has changed since
    ''' LastRead.
    ''' </summary>
    Public MustOverride Function NeedDataRefresh() As Boolean Implements IAppointmentScheduler.NeedDataRefresh

    ''' <summary>
    ''' Instance-level permission checks exposed through the security interface; a subclass can tie
    ''' them to one record rather than to the type alone.
    ''' </summary>
    Protected MustOverride Function CanAddAppointment() As Boolean Implements IAppointmentSecurity.CanAdd

    Protected MustOverride Function CanEditAppointment() As Boolean Implements IAppointmentSecurity.CanEdit

    Protected MustOverride Function CanDeleteAppointment() As Boolean Implements IAppointmentSecurity.CanDelete

    Protected MustOverride Function GetParentType() As Type Implements IAppointmentSecurity.GetParentType

#End Region

#End Region


#Region "Shared Methods"

#Region "Security Helper Methods"
    ''' <summary>
    ''' Permission keys are the full name of T, so these helpers give every instance of one
    ''' scheduler type the same add, edit, delete and access rights.
    ''' </summary>
    Public Shared Function CanAdd() As Boolean
        Return Security.Principal.CurrentPrincipal.CanAddObject(GetType(T).FullName)
    End Function
    Public Shared Function CanEdit() As Boolean
        Return Security.Principal.CurrentPrincipal.CanEditObject(GetType(T).FullName)
    End Function
    Public Shared Function CanDelete() As Boolean
        Return Security.Principal.CurrentPrincipal.CanDeleteObject(GetType(T).FullName)
    End Function
    Public Shared Function CanAccess() As Boolean
        Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(T).FullName)
    End Function
#End Region

#End Region

#Region "Data Access Portal"


    ''' <summary>
    ''' Expects edr to already be on the first row of the first result set, which carries the
    ''' scheduler header. After that, the reader must return jobs, service requests, resources and
    ''' appointments in that order, and each list's GetList consumes its own set. Changing the order
    ''' of the NextResult calls or of the query's result sets would feed rows to the wrong list.
    ''' </summary>
    Protected Sub OnFetch(ByVal edr As ExtendedSafeDataReader, ByVal parent As IAppointmentScheduler)
        _StartDate = edr.GetDateTime("StartDate")
        _EndDate = edr.GetDateTime("EndDate")
        ' Taken from the local clock, not from the reader, at the moment this snapshot is built.
        _LastRead = Date.Now
        _Caption = edr.GetString("Caption")
        _AppointmentType = edr.GetEnum(Of SchedulerAppointmentType)("AppointmentType")
        _JobType = edr.GetEnum(Of JobAppointmentType)("JobType")
        _ServiceRequestType = edr.GetEnum(Of ServiceRequestAppointmentType)("ServiceRequestType")
        _ResourceType = edr.GetEnum(Of SchedulerResourceType)("ResourceType")
        _StaffType = edr.GetEnum(Of StaffResourceType)("StaffType")

        ' A stored icon is decoded and brought to both sizes. For example, a 64x64 icon yields a
        ' new 32x32 bitmap and a new 16x16 bitmap, and the decoded original is disposed. A 16x16
        ' icon is kept as _Image, and only a 32x32 copy is made.
        If Not edr.IsDBNull("Icon") Then
            Dim ImageTemp As Image
            ImageTemp = Drawing.Image.FromStream(New IO.MemoryStream(CType(edr.GetValue("Icon"), Byte())))
            If ImageTemp.Width = 32 AndAlso ImageTemp.Height = 32 Then
                _LargeImage = ImageTemp
            Else
                _LargeImage = New Drawing.Bitmap(ImageTemp, 32, 32)
            End If
            If ImageTemp.Width = 16 AndAlso ImageTemp.Height = 16 Then
                _Image = ImageTemp
            Else
                _Image = New Drawing.Bitmap(ImageTemp, 16, 16)
            End If
            ' The decoded image is disposed only when neither field still points at it, since
            ' disposing a referenced image would leave that field unusable.
            If _LargeImage IsNot ImageTemp AndAlso _Image IsNot ImageTemp Then ImageTemp.Dispose()

        Else
            ' The type test comes first, so a custom scheduler gets the custom icons whatever its
            ' AppointmentType. The All type shares those icons, and any other type gets no icon.
            If Me.GetType Is GetType(CustomAppointmentScheduler) Then
                _LargeImage = My.Resources.CustomScheduler32
                _Image = My.Resources.CustomScheduler16
            ElseIf AppointmentType = SchedulerAppointmentType.Job Then
                _LargeImage = My.Resources.JobScheduler32
                _Image = My.Resources.JobScheduler16
            ElseIf AppointmentType = SchedulerAppointmentType.ServiceRequest Then
                _LargeImage = My.Resources.ServiceRequestScheduler32
                _Image = My.Resources.ServiceRequestScheduler16
            ElseIf AppointmentType = SchedulerAppointmentType.All Then
                _LargeImage = My.Resources.CustomScheduler32
                _Image = My.Resources.CustomScheduler16
            Else
                _LargeImage = Nothing
                _Image = Nothing
            End If
        End If

        ' Labels and statuses come from fixed default lists rather than from the reader, so no
        ' result set is consumed for them.
        _Labels = SchedulerLabelInfoList.GetDefaultList
        _Statuses = SchedulerStatusInfoList.GetDefaultList

        edr.NextResult()

        _Jobs = SchedulerJobInfoList.GetList(edr)

        edr.NextResult()

        _ServiceRequests = SchedulerServiceRequestInfoList.GetList(edr)


        edr.NextResult()

        _Resources = SchedulerResourceInfoList.GetList(edr)


        edr.NextResult()

        ' The appointment list receives the parent scheduler; in the shown subclass that parent is
        ' the scheduler being filled.
        _Appointments = SchedulerAppointmentList.GetList(edr, parent)

    End Sub

#End Region

End Class
End Namespace
