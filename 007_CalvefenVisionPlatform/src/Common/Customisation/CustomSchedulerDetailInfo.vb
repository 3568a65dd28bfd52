' Loads one custom scheduler definition through the CSLA data portal and exposes it read-only,
' apart from three settable subtype properties. GetObject passes the id to DataPortal_Fetch, which
' reads one row from [admin].[getCustomScheduler] and maps its enumeration columns. The fetch also
' builds 16 and 32 pixel icons, from stored bytes or built-in resources. Permission checks are
' delegated by id to CustomAppointmentScheduler, and Dispose releases the two images.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Drawing

Namespace Common.Customisation

''' <summary>
''' Serializable so the CSLA data portal can move the object between client and server.
''' </summary>
<Serializable()>
Public Class CustomSchedulerDetailInfo
    Inherits Core.CalvefenReadOnlyBase(Of CustomSchedulerDetailInfo)
    Implements IDisposable

#Region " Declarations "

    Private _Id As Integer
    ''' <summary>
    ''' Appointment and resource kinds read from the AppointmentType and ResourceType columns.
    ''' </summary>
    Private _AppointmentType As SchedulerAppointmentType
    Private _ResourceType As SchedulerResourceType
    Private _Description As String
    Private _Caption As String
    Private _Tooltip As String
    Private _Active As Boolean
    Private _Image As Image
    Private _LargeImage As Image
    ''' <summary>
    ''' Subtype selections read from the row. They are the only properties in this class with
    ''' setters, so callers can change them after the fetch.
    ''' </summary>
    Private _StaffType As StaffResourceType
    Private _JobType As JobAppointmentType
    Private _ServiceRequestType As ServiceRequestAppointmentType

#End Region

#Region " Properties "

    ''' <summary>
    ''' Overrides the Id declared by the base class and returns the value read from the
    ''' CustomSchedulerId column.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property AppointmentType As SchedulerAppointmentType
        Get
            Return _AppointmentType
        End Get
    End Property

    Public ReadOnly Property ResourceType As SchedulerResourceType
        Get
            Return _ResourceType
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return _Description
        End Get
    End Property

    Public ReadOnly Property Caption As String
        Get
            Return _Caption
        End Get
    End Property

    Public ReadOnly Property Tooltip As String
        Get
            Return _Tooltip
        End Get
    End Property

    Public ReadOnly Property Active As Boolean
        Get
            Return _Active
        End Get
    End Property

    Public ReadOnly Property Image As Image
        Get
            Return _Image
        End Get
    End Property

    Public ReadOnly Property LargeImage As Image
        Get
            Return _LargeImage
        End Get
    End Property

    Public Property StaffType As StaffResourceType
        Get
            Return _StaffType
        End Get
        Set(ByVal value As StaffResourceType)
            _StaffType = value
        End Set
    End Property

    Public Property JobType As JobAppointmentType
        Get
            Return _JobType
        End Get
        Set(ByVal value As JobAppointmentType)
            _JobType = value
        End Set
    End Property

    Public Property ServiceRequestType As ServiceRequestAppointmentType
        Get
            Return _ServiceRequestType
        End Get
        Set(ByVal value As ServiceRequestAppointmentType)
            _ServiceRequestType = value
        End Set
    End Property

#End Region

#Region " Authorisation Rules "

    ''' <summary>
    ''' Each static check forwards the id to the matching CustomAppointmentScheduler check; the
    ''' instance overloads pass this object's own Id.
    ''' </summary>
    Public Shared Function CanAdd(ByVal Id As Integer) As Boolean
        Return CustomAppointmentScheduler.CanAdd(Id)
    End Function

    Public Function CanAdd() As Boolean
        ' Uses the Id loaded by the fetch, which stays 0 when the fetch found no row.
        Return CanAdd(Id)
    End Function

    Public Shared Function CanEdit(ByVal Id As Integer) As Boolean
        Return CustomAppointmentScheduler.CanEdit(Id)
    End Function

    Public Function CanEdit() As Boolean
        Return CanEdit(Id)
    End Function

    Public Shared Function CanDelete(ByVal Id As Integer) As Boolean
        Return CustomAppointmentScheduler.CanDelete(Id)
    End Function

    Public Function CanDelete() As Boolean
        Return CanDelete(Id)
    End Function

    Public Shared Function CanAccess(ByVal Id As Integer) As Boolean
        Return CustomAppointmentScheduler.CanAccess(Id)
    End Function

    Public Function CanAccess() As Boolean
        Return CanAccess(Id)
    End Function

#End Region

#Region " Factory Methods "

    Public Shared Function GetObject(ByVal id As Integer) As CustomSchedulerDetailInfo
        ' Wraps the id in single-value criteria; the data portal creates the object and runs
        ' DataPortal_Fetch with them.
        Return DataPortal.Fetch(Of CustomSchedulerDetailInfo)(New SingleCriteria(Of CustomSchedulerDetailInfo, Integer)(id))
    End Function

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomSchedulerDetailInfo, Integer))

        ' Opens the platform connection; the nested Using blocks dispose the reader, command and
        ' manager in reverse order.
        Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[admin].[getCustomScheduler]"

                cmd.Parameters.AddWithValue("@CustomSchedulerId", criteria.Value)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' If no row is returned, every field keeps its default: Id 0, text fields
                    ' Nothing, enumerations at their zero value and no images. This differs from
                    ' the pivot info, which fills in placeholders.
                    If dr.Read Then
                        With dr
                            _Id = .GetInteger("CustomSchedulerId")
                            _Description = dr.GetString("Description")
                            _Caption = dr.GetString("Caption")
                            ' Enumeration columns are converted by the reader's GetEnum.
                            _AppointmentType = dr.GetEnum(Of SchedulerAppointmentType)("AppointmentType")
                            _ResourceType = dr.GetEnum(Of SchedulerResourceType)("ResourceType")
                            _Tooltip = dr.GetString("Tooltip")
                            _Active = dr.GetBoolean("IsActive")
                            _StaffType = dr.GetEnum(Of StaffResourceType)("StaffType")
                            _JobType = dr.GetEnum(Of JobAppointmentType)("JobType")
                            _ServiceRequestType = dr.GetEnum(Of ServiceRequestAppointmentType)("ServiceRequestType")
                            ' Errors while decoding or resizing the icon are caught and ignored,
                            ' leaving the images as assigned up to that point.
                            Try
                                If .IsDBNull("Icon") Then

                                    ' The built-in scheduler icons are used when no icon is
                                    ' stored.
                                    _LargeImage = My.Resources.CustomScheduler32
                                    _Image = My.Resources.CustomScheduler16

                                Else

                                    Dim iconImage As Image = Image.FromStream(New IO.MemoryStream(CType(.GetValue("Icon"), Byte())))

                                    ' Reuses the decoded image when it already has the target size
                                    ' and otherwise scales a copy. For example, a 16x16 icon
                                    ' becomes _Image directly and is scaled into a new 32x32
                                    ' Bitmap for _LargeImage.
                                    _LargeImage = If(iconImage.Width = 32 AndAlso iconImage.Height = 32, iconImage, New Bitmap(iconImage, 32, 32))
                                    _Image = If(iconImage.Width = 16 AndAlso iconImage.Height = 16, iconImage, New Bitmap(iconImage, 16, 16))
                                    ' Frees the decoded image only when neither field references
                                    ' it. For example, a 24x24 icon yields two new bitmaps and the
                                    ' original is disposed.
                                    If iconImage IsNot _LargeImage AndAlso iconImage IsNot _Image Then iconImage.Dispose()

                                End If

                            Catch ex As Exception
                            End Try
                        End With
                    End If
                End Using
            End Using
        End Using

    End Sub

#End Region

#Region " IDisposable "

    ''' <summary>
    ''' Guards Dispose so the images are released at most once.
    ''' </summary>
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Disposes both images and clears the fields, so Image and LargeImage return
                ' Nothing afterwards.
                If Image IsNot Nothing Then
                    Image.Dispose()
                    _Image = Nothing
                End If

                If LargeImage IsNot Nothing Then
                    LargeImage.Dispose()
                    _LargeImage = Nothing
                End If

            End If
        End If
        ' The flag is set even when disposing is False, after which a later Dispose(True) does
        ' nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

#End Region

End Class

End Namespace
