' Holds one row of integer default settings for case files, remarks, e-mails, phone calls, tasks,
' leads and opportunities, read from the [crm].[DefaultsExpanded] view, and keeps one shared copy
' in memory. GetCachedObject returns that copy, and on first use fetches it through the CSLA data
' portal, which runs DataPortal_Fetch to fill the properties. GetObject first calls
' InvalidateCache, which drops the copy when CacheHelper reports the "CRMDefaults" data as changed
' since the copy's RetrieveDate, and then returns the cached copy or a freshly fetched one. Every
' read and replacement of the shared copy happens inside SyncLock cacheLock.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Cache
Imports System.Data

Namespace ContactManagement

    ''' <summary>
    ''' Read-only CSLA object: properties are set only by LoadProperty during the fetch, so callers
    ''' cannot change the cached instance, and every caller of GetCachedObject receives the same
    ''' values.
    ''' </summary>
    <Serializable()> Public Class DefaultInfo : Inherits ReadOnlyBase(Of DefaultInfo)

#Region " Business Methods "

        ''' <summary>
        ''' Default case file status id. Like the properties below it, it is loaded from a text
        ''' column and parsed, so text that does not parse as an integer reads as 0.
        ''' </summary>
        Public ReadOnly Property CaseFileStatus() As Integer
            Get
                Return GetProperty(_CaseFileStatusProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _CaseFileStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CaseFileStatus)

#End Region

#Region " Business Methods "

        Public ReadOnly Property CaseFilePriority() As Integer
            Get
                Return GetProperty(_CaseFilePriorityProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _CaseFilePriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CaseFilePriority)

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Case file category. Unlike its neighbours, it is loaded from the CaseFileCategory
        ''' column, so the property name and the column name differ.
        ''' </summary>
        Public ReadOnly Property Category() As Integer
            Get
                Return GetProperty(_CategoryProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _CategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Category)

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Remark defaults: status, priority and category ids, loaded from the RemarkStatus,
        ''' RemarkPriority and RemarkCategory columns.
        ''' </summary>
        Public ReadOnly Property RemarkStatus() As Integer
            Get
                Return GetProperty(_RemarkStatusProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _RemarkStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RemarkStatus)

#End Region

#Region " Business Methods "

        Public ReadOnly Property RemarkPriority() As Integer
            Get
                Return GetProperty(_RemarkPriorityProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _RemarkPriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RemarkPriority)

#End Region

#Region " Business Methods "

        Public ReadOnly Property RemarkCategory() As Integer
            Get
                Return GetProperty(_RemarkCategoryProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _RemarkCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RemarkCategory)

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' E-mail defaults are loaded from the EmailStatus, EmailPriority and EmailCategory
        ''' columns, using the same parse-or-0 rule.
        ''' </summary>
        Public ReadOnly Property EmailStatus() As Integer
            Get
                Return GetProperty(_EmailStatusProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _EmailStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EmailStatus)

#End Region

#Region " Business Methods "

        Public ReadOnly Property EmailPriority() As Integer
            Get
                Return GetProperty(_EmailPriorityProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _EmailPriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EmailPriority)

#End Region

#Region " Business Methods "

        Public ReadOnly Property EmailCategory() As Integer
            Get
                Return GetProperty(_EmailCategoryProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _EmailCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EmailCategory)

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Phone call defaults come from the three PhoneCall columns of matching names.
        ''' </summary>
        Public ReadOnly Property PhoneCallStatus() As Integer
            Get
                Return GetProperty(_PhoneCallStatusProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _PhoneCallStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PhoneCallStatus)

#End Region

#Region " Business Methods "

        Public ReadOnly Property PhoneCallPriority() As Integer
            Get
                Return GetProperty(_PhoneCallPriorityProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _PhoneCallPriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PhoneCallPriority)

#End Region

#Region " Business Methods "

        Public ReadOnly Property PhoneCallCategory() As Integer
            Get
                Return GetProperty(_PhoneCallCategoryProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _PhoneCallCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PhoneCallCategory)

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Task defaults come from the TaskStatus, TaskPriority and TaskCategory columns.
        ''' </summary>
        Public ReadOnly Property TaskStatus() As Integer
            Get
                Return GetProperty(_TaskStatusProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _TaskStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaskStatus)

#End Region

#Region " Business Methods "

        Public ReadOnly Property TaskPriority() As Integer
            Get
                Return GetProperty(_TaskPriorityProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _TaskPriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaskPriority)

#End Region

#Region " Business Methods "

        Public ReadOnly Property TaskCategory() As Integer
            Get
                Return GetProperty(_TaskCategoryProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _TaskCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaskCategory)

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Lead and opportunity defaults are sales source, category and process ids rather than
        ''' status, priority and category.
        ''' </summary>
        Public ReadOnly Property LeadSalesSource() As Integer
            Get
                Return GetProperty(_LeadSalesSourceProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _LeadSalesSourceProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LeadSalesSource)

#End Region

#Region " Business Methods "

        Public ReadOnly Property LeadSalesCategory() As Integer
            Get
                Return GetProperty(_LeadSalesCategoryProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _LeadSalesCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LeadSalesCategory)

#End Region

#Region " Business Methods "

        Public ReadOnly Property LeadSalesProcess() As Integer
            Get
                Return GetProperty(_LeadSalesProcessProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _LeadSalesProcessProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LeadSalesProcess)

#End Region

#Region " Business Methods "

        Public ReadOnly Property OpportunitySalesSource() As Integer
            Get
                Return GetProperty(_OpportunitySalesSourceProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _OpportunitySalesSourceProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OpportunitySalesSource)

#End Region

#Region " Business Methods "

        Public ReadOnly Property OpportunitySalesCategory() As Integer
            Get
                Return GetProperty(_OpportunitySalesCategoryProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _OpportunitySalesCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OpportunitySalesCategory)

#End Region

#Region " Business Methods "

        Public ReadOnly Property OpportunitySalesProcess() As Integer
            Get
                Return GetProperty(_OpportunitySalesProcessProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _OpportunitySalesProcessProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OpportunitySalesProcess)

#End Region

#Region " Cache Class "

        ''' <summary>
        ''' The one shared instance. Nothing means the next GetCachedObject call must fetch. It is
        ''' read and replaced only while cacheLock is held.
        ''' </summary>
        Private Shared cachedObject As DefaultInfo = Nothing
        ''' <summary>
        ''' Shared lock object that guards cachedObject across threads for both GetCachedObject and
        ''' InvalidateCache.
        ''' </summary>
        Private Shared ReadOnly cacheLock As New Object()
        ''' <summary>
        ''' Time the instance's data was read. DataPortal_Fetch overwrites it with the RetrieveDate
        ''' column, and InvalidateCache compares it against the "CRMDefaults" refresh state. The
        ''' DateTime.Now initializer applies only until that load.
        ''' </summary>
        Private retrievedOn As DateTime = DateTime.Now

#Region " Constructors "

        ''' <summary>
        ''' Leaves every property at 0 until DataPortal_Fetch loads it.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Gets the cached item
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Function GetCachedObject() As DefaultInfo
            ' The lock is held through the database fetch, so concurrent first callers wait and
            ' only one fetch runs. The other callers then get the instance it produced.
            SyncLock cacheLock
                If cachedObject Is Nothing Then
                    ' DataPortal.Fetch with no criteria runs the parameterless DataPortal_Fetch
                    ' below. If that throws, for example because the view is empty, cachedObject
                    ' stays Nothing and the next call tries again.
                    cachedObject = DataPortal.Fetch(Of DefaultInfo)()
                End If
                Return cachedObject
            End SyncLock
        End Function

        ''' <summary>
        ''' Gets the item
        ''' </summary>
        ''' <returns> The item</returns>
        Friend Shared Function GetObject() As DefaultInfo
            ' Checking staleness before reading means a changed "CRMDefaults" set is reloaded
            ' here. GetCachedObject alone keeps returning the old copy until something calls
            ' InvalidateCache.
            InvalidateCache()
            Return GetCachedObject()
        End Function

        ''' <summary>
        ''' Clears the shared copy only when one exists and CacheHelper.RefreshRequired, given the
        ''' copy's retrievedOn, reports it as out of date. It never fetches; the reload happens on
        ''' the next GetCachedObject.
        ''' </summary>
        Friend Shared Sub InvalidateCache(ByVal Optional Force As Boolean = False)
            SyncLock cacheLock
                If cachedObject IsNot Nothing Then
                    If CacheHelper.RefreshRequired("CRMDefaults", cachedObject.retrievedOn) Then
                        cachedObject = Nothing
                    End If
                End If
            End SyncLock
        End Sub

#End Region

#End Region

#Region " Data Access "

#Region " Data Access - Fetch "

        ''' <summary>
        ''' Runs on the data portal. Only the first row of the view is read, so any extra rows are
        ''' ignored. An empty view throws DoesNotExistException before any property is loaded.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0}", "[crm].[DefaultsExpanded]")
                    Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If edr.Read = False Then
                            Throw New DoesNotExistException(Me.GetType())
                        Else

                            ' One variable serves every column. Integer.TryParse sets it to 0
                            ' whenever the text does not parse, so a bad column never inherits the
                            ' previous column's number. For example, text "12" loads 12, and text
                            ' "x" loads 0.
                            Dim val As Integer
                            Integer.TryParse(edr.GetString("CaseFileStatus"), val)
                            LoadProperty(_CaseFileStatusProperty, val)
                            Integer.TryParse(edr.GetString("CaseFilePriority"), val)
                            LoadProperty(_CaseFilePriorityProperty, val)
                            Integer.TryParse(edr.GetString("CaseFileCategory"), val)
                            ' The CaseFileCategory column feeds the Category property.
                            LoadProperty(_CategoryProperty, val)

                            Integer.TryParse(edr.GetString("RemarkStatus"), val)
                            LoadProperty(_RemarkStatusProperty, val)

                            Integer.TryParse(edr.GetString("RemarkPriority"), val)
                            LoadProperty(_RemarkPriorityProperty, val)

                            Integer.TryParse(edr.GetString("RemarkCategory"), val)
                            LoadProperty(_RemarkCategoryProperty, val)

                            Integer.TryParse(edr.GetString("EmailStatus"), val)
                            LoadProperty(_EmailStatusProperty, val)

                            Integer.TryParse(edr.GetString("EmailPriority"), val)
                            LoadProperty(_EmailPriorityProperty, val)

                            Integer.TryParse(edr.GetString("EmailCategory"), val)
                            LoadProperty(_EmailCategoryProperty, val)

                            Integer.TryParse(edr.GetString("PhoneCallStatus"), val)
                            LoadProperty(_PhoneCallStatusProperty, val)

                            Integer.TryParse(edr.GetString("PhoneCallPriority"), val)
                            LoadProperty(_PhoneCallPriorityProperty, val)

                            Integer.TryParse(edr.GetString("PhoneCallCategory"), val)
                            LoadProperty(_PhoneCallCategoryProperty, val)

                            Integer.TryParse(edr.GetString("TaskStatus"), val)
                            LoadProperty(_TaskStatusProperty, val)

                            Integer.TryParse(edr.GetString("TaskPriority"), val)
                            LoadProperty(_TaskPriorityProperty, val)

                            Integer.TryParse(edr.GetString("TaskCategory"), val)
                            LoadProperty(_TaskCategoryProperty, val)

                            ' The sales columns follow the same parse-or-0 rule as the columns
                            ' above.
                            Integer.TryParse(edr.GetString("LeadSalesSource"), val)
                            LoadProperty(_LeadSalesSourceProperty, val)
                            Integer.TryParse(edr.GetString("LeadSalesCategory"), val)
                            LoadProperty(_LeadSalesCategoryProperty, val)
                            Integer.TryParse(edr.GetString("LeadSalesProcess"), val)
                            LoadProperty(_LeadSalesProcessProperty, val)

                            Integer.TryParse(edr.GetString("OpportunitySalesSource"), val)
                            LoadProperty(_OpportunitySalesSourceProperty, val)
                            Integer.TryParse(edr.GetString("OpportunitySalesCategory"), val)
                            LoadProperty(_OpportunitySalesCategoryProperty, val)
                            Integer.TryParse(edr.GetString("OpportunitySalesProcess"), val)
                            LoadProperty(_OpportunitySalesProcessProperty, val)

                            ' Stores the view's RetrieveDate as the freshness stamp that
                            ' InvalidateCache compares. It is read directly as a date, not parsed
                            ' like the columns above.
                            Me.retrievedOn = edr.GetDateTime("RetrieveDate")
                        End If
                    End Using
                End Using
            End Using
        End Sub
#End Region

#End Region

    End Class

End Namespace
