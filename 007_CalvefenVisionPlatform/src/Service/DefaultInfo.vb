' Holds service-module default settings read from the first row of [sv].[DefaultsExpanded], kept
' as one shared cached instance. GetCachedObject returns that instance and fetches it on first
' use. GetObject first lets InvalidateCache drop the instance if the cache helper reports the
' "ServiceDefaults" entry as needing a refresh since the stored retrieval time, then goes through
' GetCachedObject. DataPortal_Fetch loads every registered property at once, including two flags
' computed from active-row counts. It also records the row's RetrieveDate for that staleness
' check.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Reporting
Imports Csla
Imports System.Linq.Expressions

Namespace Service
    <Serializable()>
    Public Class DefaultInfo
        Inherits ReadOnlyBase(Of DefaultInfo)

#Region " Fields "

        ''' <summary>
        ''' Shared by all callers in the process; Nothing means the next GetCachedObject call goes
        ''' to the database.
        ''' </summary>
        Private Shared cachedObject As DefaultInfo = Nothing

        ''' <summary>
        ''' Starts as the construction time but is overwritten by the row's RetrieveDate during
        ''' fetch; InvalidateCache hands it to the cache helper to judge staleness.
        ''' </summary>
        Private _retrievedOn As DateTime = DateTime.Now

#End Region

#Region " Properties "

        ''' <summary>
        ''' True when more than 100000 active service items exist, as counted once during fetch.
        ''' </summary>
        Private Shared ReadOnly _ServiceItemLookupPerformanceStateEnabledProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceItemLookupPerformanceStateEnabled)
        Public Overridable ReadOnly Property ServiceItemLookupPerformanceStateEnabled As Boolean
            Get
                Return Getproperty(_ServiceItemLookupPerformanceStateEnabledProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceRequestLookupPerformanceStateEnabledProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceRequestLookupPerformanceStateEnabled)
        Public Overridable ReadOnly Property ServiceRequestLookupPerformanceStateEnabled As Boolean
            Get
                Return Getproperty(_ServiceRequestLookupPerformanceStateEnabledProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProcessableInvoiceStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(Def) Def.ProcessableInvoiceStatus)
        Public ReadOnly Property ProcessableInvoiceStatus() As Integer
            Get
                Return GetProperty(_ProcessableInvoiceStatusProperty)
            End Get
        End Property

        Private Shared ReadOnly _AfterInvoiceStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(Def) Def.AfterInvoiceStatus)
        Public ReadOnly Property AfterInvoiceStatus() As Integer
            Get
                Return GetProperty(_AfterInvoiceStatusProperty)
            End Get
        End Property

        Private Shared ReadOnly _ShowPostingScreenProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(Def) Def.ShowPostingScreen)
        Public ReadOnly Property ShowPostingScreen() As Boolean
            Get
                Return GetProperty(_ShowPostingScreenProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectLevelProperty As PropertyInfo(Of Enumerations.TransactionLevelMethod) = RegisterProperty(Of Enumerations.TransactionLevelMethod)(Function(Def) Def.ProjectLevel)
        Public ReadOnly Property ProjectLevel() As Enumerations.TransactionLevelMethod
            Get
                Return GetProperty(_ProjectLevelProperty)
            End Get
        End Property

        Private Shared ReadOnly _ForceProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(Def) Def.ForceProject)
        Public ReadOnly Property ForceProject() As Boolean
            Get
                Return GetProperty(_ForceProjectProperty)
            End Get
        End Property

        Private Shared ReadOnly _RequestRequestTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(Def) Def.RequestRequestType)
        Public ReadOnly Property RequestRequestType() As Integer
            Get
                Return GetProperty(_RequestRequestTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _RequestAreaProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(Def) Def.RequestArea)
        Public ReadOnly Property RequestArea() As Integer
            Get
                Return GetProperty(_RequestAreaProperty)
            End Get
        End Property

        Private Shared ReadOnly _RequestStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(Def) Def.RequestStatus)
        Public ReadOnly Property RequestStatus() As Integer
            Get
                Return GetProperty(_RequestStatusProperty)
            End Get
        End Property

        Private Shared ReadOnly _RequestPriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(Def) Def.RequestPriority)
        Public ReadOnly Property RequestPriority() As Integer
            Get
                Return GetProperty(_RequestPriorityProperty)
            End Get
        End Property

        Private Shared ReadOnly _RequestDepartmentProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(Def) Def.RequestDepartment)
        Public ReadOnly Property RequestDepartment() As Integer
            Get
                Return GetProperty(_RequestDepartmentProperty)
            End Get
        End Property
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Fetches only when nothing is cached and never checks for staleness here, so a stale
        ''' instance is returned until GetObject or InvalidateCache clears it.
        ''' </summary>
        Friend Shared Function GetCachedObject() As DefaultInfo

            If cachedObject Is Nothing Then
                cachedObject = DataPortal.Fetch(Of DefaultInfo)()
            End If
            Return cachedObject

        End Function

        ''' <summary>
        ''' Each call may drop a stale instance before returning either the cached one or a newly
        ''' fetched one.
        ''' </summary>
        Friend Shared Function GetObject() As DefaultInfo

            InvalidateCache()
            Return GetCachedObject()

        End Function

        ''' <summary>
        ''' Clears the cached instance only when one exists and the cache helper reports the
        ''' "ServiceDefaults" key as needing refresh relative to that instance's retrieval time;
        ''' otherwise the instance stays in place.
        ''' </summary>
        Friend Shared Sub InvalidateCache(Optional Force As Boolean = False)

            If cachedObject IsNot Nothing AndAlso Cache.CacheHelper.RefreshRequired("ServiceDefaults", cachedObject._retrievedOn) Then
                cachedObject = Nothing
            End If

        End Sub
#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()

            Using connManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = connManager.Connection.CreateCommand

                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0}", "[sv].[DefaultsExpanded]")

                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader)

                        ' The defaults view must return at least one row; an empty result raises
                        ' DoesNotExistException, and only the first row is read.
                        If Not dr.Read Then
                            Throw New DoesNotExistException(Me.GetType)
                        End If

                        ' Both performance flags come from separate scalar COUNT queries on active
                        ' rows, not from the reader. Each is True only when its count exceeds
                        ' 100000, so 100001 active items gives True and exactly 100000 gives
                        ' False.
                        With dr
                            'Lookup Performance
                            LoadProperty(_ServiceItemLookupPerformanceStateEnabledProperty,
                                         (ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = 1", "[sv].[ServiceItem]", "IsActive")) > 100000))
                            LoadProperty(_ServiceRequestLookupPerformanceStateEnabledProperty,
                                         (ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = 1", "[sv].[ServiceRequestExpanded]", "IsActive")) > 100000))


                            'Posting Options
                            Dim ShowPostingScreen As Boolean
                            ' Settings are stored as text and parsed with TryParse. A value that
                            ' is missing or does not parse leaves the type default, so an
                            ' unparseable ShowPostingScreen loads False, and the integer settings
                            ' below load 0.
                            Boolean.TryParse(.GetString("ShowPostingScreen"), ShowPostingScreen)
                            LoadProperty(_ShowPostingScreenProperty, ShowPostingScreen)

                            'Set the Invoice updating preferences
                            Dim AfterInvoiceStatus As Integer
                            ' Both invoice statuses follow the same parse, so missing or
                            ' non-numeric text becomes status 0.
                            Integer.TryParse(.GetString("AfterInvoiceStatus"), AfterInvoiceStatus)
                            LoadProperty(_AfterInvoiceStatusProperty, AfterInvoiceStatus)
                            Dim ProcessableInvoiceStatus As Integer
                            Integer.TryParse(.GetString("ProcessableInvoiceStatus"), ProcessableInvoiceStatus)
                            LoadProperty(_ProcessableInvoiceStatusProperty, ProcessableInvoiceStatus)

                            'GL/Project Settings
                            LoadPropertyConvert(Of Enumerations.TransactionLevelMethod, Integer)(_ProjectLevelProperty, 0)
                            ' Project settings are fixed rather than read from the row: the level
                            ' is the enumeration member converted from 0 by LoadPropertyConvert
                            ' just above, and forcing a project is off.
                            LoadProperty(_ForceProjectProperty, False)

                            'Request Defaults
                            Dim RequestArea As Integer
                            ' Each request default is an id parsed from text, giving 0 when the
                            ' text is empty or not a number.
                            Integer.TryParse(.GetString("RequestArea"), RequestArea)
                            LoadProperty(_RequestAreaProperty, RequestArea)

                            Dim RequestStatus As Integer
                            Integer.TryParse(.GetString("RequestStatus"), RequestStatus)
                            LoadProperty(_RequestStatusProperty, RequestStatus)

                            Dim RequestPriority As Integer
                            Integer.TryParse(.GetString("RequestPriority"), RequestPriority)
                            LoadProperty(_RequestPriorityProperty, RequestPriority)

                            Dim RequestDepartment As Integer
                            Integer.TryParse(.GetString("RequestDepartment"), RequestDepartment)
                            LoadProperty(_RequestDepartmentProperty, RequestDepartment)

                            Dim RequestRequestType As Integer
                            Integer.TryParse(.GetString("RequestRequestType"), RequestRequestType)
                            LoadProperty(_RequestRequestTypeProperty, RequestRequestType)

                            ' The row's RetrieveDate becomes the timestamp that InvalidateCache
                            ' passes to the cache helper, so staleness is measured from the
                            ' database value rather than from the local time when the object was
                            ' created.
                            _retrievedOn = .GetDateTime("RetrieveDate")

                        End With

                    End Using

                End Using
            End Using

        End Sub

#End Region

    End Class

End Namespace
