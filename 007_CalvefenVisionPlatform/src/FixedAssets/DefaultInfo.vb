' Loads the fixed-asset default settings from the platform database into a read-only CSLA object
' and keeps one shared copy in memory. GetCachedObject fetches through the data portal only when
' no copy is held. GetObject first lets InvalidateCache drop a stale copy, judged by the retrieval
' time stored on it, and then returns the cached or newly fetched copy. DataPortal_Fetch reads a
' single row of defaults and parses its text columns into flags and level values. When the license
' lacks project maintenance, it loads neutral project settings instead.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Licensing

Namespace FixedAssets
    <Serializable()>
    Public Class DefaultInfo
        Inherits Csla.ReadOnlyBase(Of DefaultInfo)

        Public Sub New()
            ' Holds the current time only until a fetch replaces it with the RetrieveDate value
            ' from the database row.
            Me._retrievedOn = DateTime.Now
        End Sub

#Region "Fields"
        Private _retrievedOn As DateTime
        ''' <summary>
        ''' This one instance is shared by every caller in the process. GetCachedObject sets it and
        ''' InvalidateCache clears it.
        ''' </summary>
        Private Shared cachedObject As DefaultInfo = Nothing
#End Region

#Region "Properties"
        Public ReadOnly Property ShowAutoPostingScreen As Boolean
            Get
                Return GetProperty(_ShowAutoPostingScreenProperty)
            End Get
        End Property
        ''' <summary>
        ''' True when the count of active fixed assets exceeds 100000, as computed during the fetch.
        ''' </summary>
        Public Overridable ReadOnly Property FixedAssetLookupPerformanceStateEnabled As Boolean
            Get
                Return GetProperty(_FixedAssetLookupPerformanceStateEnabledProperty)
            End Get
        End Property
        Public ReadOnly Property ProjectLevel As TransactionLevelMethod
            Get
                Return GetProperty(_ProjectLevelProperty)
            End Get
        End Property
        Public ReadOnly Property ForceProject As Boolean
            Get
                Return GetProperty(_ForceProjectProperty)
            End Get
        End Property
        Public ReadOnly Property AnalysisCodeLevel As TransactionLevelMethod
            Get
                Return GetProperty(_AnalysisCodeLevelProperty)
            End Get
        End Property
        Public ReadOnly Property ForceAnalysisCode As Boolean
            Get
                Return GetProperty(_ForceAnalysisCodeProperty)
            End Get
        End Property
        Public ReadOnly Property JournalProjectLevel As TransactionLevelMethod
            Get
                Return GetProperty(_JournalProjectLevelProperty)
            End Get
        End Property
        Public ReadOnly Property ForceJournalProject As Boolean
            Get
                Return GetProperty(_ForceJournalProjectProperty)
            End Get
        End Property
        Public ReadOnly Property JournalAnalysisCodeLevel As TransactionLevelMethod
            Get
                Return GetProperty(_JournalAnalysisCodeLevelProperty)
            End Get
        End Property
        Public ReadOnly Property ForceJournalAnalysisCode As Boolean
            Get
                Return GetProperty(_ForceJournalAnalysisCodeProperty)
            End Get
        End Property

#End Region

#Region "Factory Methods"

        Friend Shared Function GetCachedObject() As DefaultInfo
            ' The database is read only when nothing is cached, so repeated calls return the same
            ' instance until the cache is cleared.
            If cachedObject Is Nothing Then cachedObject = DataPortal.Fetch(Of DefaultInfo)()
            Return cachedObject
        End Function

        Friend Shared Function GetObject() As DefaultInfo
            ' Unlike GetCachedObject, this checks staleness first. A cleared field makes the next
            ' line fetch fresh data.
            InvalidateCache()
            Return DefaultInfo.GetCachedObject()
        End Function

#End Region

#Region "Cache Management"

        Friend Shared Sub InvalidateCache(Optional Force As Boolean = False)
            ' Nothing happens when no object is cached. Otherwise CacheHelper decides, from the
            ' "FixedAssetDefaults" key and the stored retrieval time, whether the copy must be
            ' dropped.
            If cachedObject IsNot Nothing AndAlso CacheHelper.RefreshRequired("FixedAssetDefaults", cachedObject._retrievedOn) Then cachedObject = Nothing
        End Sub

#End Region

#Region "Data Access"
        ''' <summary>
        ''' Runs when GetCachedObject calls DataPortal.Fetch. It opens its own platform connection,
        ''' which is disposed with the command and reader.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            Using ctx = GetCompanyManager( _
                ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' Every column of the view is read, but only the first row is used.
                    cmd.CommandText = String.Format("SELECT * FROM {0}", _
                        "[fa].[DefaultsExpanded]")
                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then
                            With dr
                                Dim tB As Boolean
                                ' A value that does not parse, such as "1" or an empty string,
                                ' leaves tB False, so the setting defaults to off.
                                Boolean.TryParse(.GetString("ShowAutoPostingScreen"), tB)
                                LoadProperty(_ShowAutoPostingScreenProperty, tB)

                                ' Runs a separate count query rather than using the reader. For
                                ' example, 100001 active rows gives True, while exactly 100000
                                ' gives False.
                                LoadProperty(_FixedAssetLookupPerformanceStateEnabledProperty,
                                             Calvefen.Vision.Platform.Core.Data.ScalarCommand.Execute(Of Integer) _
                                        (String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = 1", "[fa].[FixedAsset]", "IsActive")) > 100000)
                                Dim tTransactionLevelMethod As Integer
                                ' An unparseable value sets the integer to 0 before it is
                                ' converted to the enumeration.
                                Integer.TryParse(.GetString("AnalysisCodeLevel"), tTransactionLevelMethod)
                                LoadPropertyConvert(Of TransactionLevelMethod, Integer)(_AnalysisCodeLevelProperty, tTransactionLevelMethod)
                                ' Reusing tB is harmless because TryParse always overwrites its
                                ' output, even when parsing fails.
                                Boolean.TryParse(.GetString("ForceAnalysisCode"), tB)
                                LoadProperty(_ForceAnalysisCodeProperty, tB)

                                ' Without project maintenance rights, the stored project columns
                                ' are ignored, so callers see no project level and no forced
                                ' project.
                                If LicenseRights.ModuleRights.HasProjectMaintenance Then
                                    Integer.TryParse(.GetString("ProjectLevel"), tTransactionLevelMethod)
                                    LoadPropertyConvert(Of TransactionLevelMethod, Integer)(_ProjectLevelProperty, tTransactionLevelMethod)
                                    Boolean.TryParse(.GetString("ForceProject"), tB)
                                    LoadProperty(_ForceProjectProperty, tB)
                                    ' tTransactionLevelMethod is reused here as well, and each
                                    ' TryParse replaces the earlier value.
                                    Integer.TryParse(.GetString("JournalProjectLevel"), tTransactionLevelMethod)
                                    LoadPropertyConvert(Of TransactionLevelMethod, Integer)(_JournalProjectLevelProperty, tTransactionLevelMethod)
                                    Boolean.TryParse(.GetString("ForceJournalProject"), tB)
                                    LoadProperty(_ForceJournalProjectProperty, tB)
                                Else
                                    LoadProperty(_ProjectLevelProperty, TransactionLevelMethod.None)
                                    LoadProperty(_ForceProjectProperty, False)
                                    LoadProperty(_JournalProjectLevelProperty, TransactionLevelMethod.None)
                                    LoadProperty(_ForceJournalProjectProperty, False)
                                End If

                                ' The journal analysis settings are loaded whatever the license,
                                ' like the non-journal analysis settings above.
                                Integer.TryParse(.GetString("JournalAnalysisCodeLevel"), tTransactionLevelMethod)
                                LoadPropertyConvert(Of TransactionLevelMethod, Integer)(_JournalAnalysisCodeLevelProperty, tTransactionLevelMethod)
                                Boolean.TryParse(.GetString("ForceJournalAnalysisCode"), tB)
                                LoadProperty(_ForceJournalAnalysisCodeProperty, tB)

                                ' The timestamp comes from the database column rather than the
                                ' local clock. InvalidateCache later passes it to CacheHelper.
                                Me._retrievedOn = .GetDateTime("RetrieveDate")
                            End With
                        Else
                            ' An empty view raises an exception out of the fetch, so
                            ' GetCachedObject assigns nothing and the cache stays empty.
                            Throw New DoesNotExistException(Me.GetType)
                        End If
                    End Using
                End Using
            End Using
        End Sub
#End Region

#Region "Property Infos"
        ''' <summary>
        ''' Each registration ties a PropertyInfo to its property through the lambda. These shared
        ''' fields are the keys that GetProperty and LoadProperty use to store and read values.
        ''' </summary>
        Private Shared ReadOnly _ShowAutoPostingScreenProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowAutoPostingScreen)
        Private Shared ReadOnly _FixedAssetLookupPerformanceStateEnabledProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.FixedAssetLookupPerformanceStateEnabled)
        Private Shared ReadOnly _ProjectLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.ProjectLevel)
        Private Shared ReadOnly _ForceProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceProject)
        Private Shared ReadOnly _AnalysisCodeLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.AnalysisCodeLevel)
        Private Shared ReadOnly _ForceAnalysisCodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceAnalysisCode)
        Private Shared ReadOnly _JournalProjectLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.JournalProjectLevel)
        Private Shared ReadOnly _ForceJournalProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceJournalProject)
        Private Shared ReadOnly _JournalAnalysisCodeLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.JournalAnalysisCodeLevel)
        ''' <summary>
        ''' Every property loaded in DataPortal_Fetch needs a matching registration here, or loading
        ''' and reading it cannot work.
        ''' </summary>
        Private Shared ReadOnly _ForceJournalAnalysisCodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceJournalAnalysisCode)
#End Region

    End Class
End Namespace
