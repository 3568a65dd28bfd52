' Loads the RENBEVIK import defaults from one database row into a read-only CSLA object and keeps
' one shared copy in a static cache. GetCachedObject fetches through the data portal only when
' that cache is empty. GetObject first lets InvalidateCache decide, through CacheHelper and the
' copy's retrieval time, whether the copy is stale, and then returns the cache. DataPortal_Fetch
' reads the expanded defaults view and parses its text columns into typed properties. When not all
' suppliers are included, it runs a second query on the same command to collect the selected
' supplier codes. The computed members derive the input, output and report folders beneath
' ImportPath.
Imports System.IO
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace RENBEVIK
    <Serializable()>
    Public NotInheritable Class DefaultInfo
        Inherits ReadOnlyBase(Of DefaultInfo)

        ''' <summary>
        ''' Holds the single instance handed out by GetCachedObject; Nothing means the next call
        ''' reads the database again.
        ''' </summary>
        Private Shared cachedObject As DefaultInfo = Nothing

        ''' <summary>
        ''' Set only in the constructor, so it records when this instance was built; InvalidateCache
        ''' passes it to CacheHelper to judge staleness.
        ''' </summary>
        Private _retrievedOn As DateTime

#Region " Constructor "

        ''' <summary>
        ''' DataPortal.Fetch creates the instance through this constructor before DataPortal_Fetch
        ''' fills it, so the stamp marks the moment of the fetch.
        ''' </summary>
        Public Sub New()
            _retrievedOn = DateTime.Now
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Registered properties have no setters and are filled only by LoadProperty in
        ''' DataPortal_Fetch, so their values change only by fetching a new instance.
        ''' </summary>
        Private Shared ReadOnly _ImportPathProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ImportPath)
        Public ReadOnly Property ImportPath() As String
            Get
                Return GetProperty(_ImportPathProperty)
            End Get
        End Property

        Private Shared ReadOnly _ArchiveProcessedFilesOlderThanDaysProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ArchiveProcessedFilesOlderThanDays)
        Public ReadOnly Property ArchiveProcessedFilesOlderThanDays() As Integer
            Get
                Return GetProperty(_ArchiveProcessedFilesOlderThanDaysProperty)
            End Get
        End Property

        Private Shared ReadOnly _ImportSalesJournalsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ImportSalesJournals)
        Public ReadOnly Property ImportSalesJournals() As Boolean
            Get
                Return GetProperty(_ImportSalesJournalsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ImportPettyCashJournalsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ImportPettyCashJournals)
        Public ReadOnly Property ImportPettyCashJournals() As Boolean
            Get
                Return GetProperty(_ImportPettyCashJournalsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ImportMonthEndJournalsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ImportMonthEndJournals)
        Public ReadOnly Property ImportMonthEndJournals() As Boolean
            Get
                Return GetProperty(_ImportMonthEndJournalsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ImportPurchaseTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ImportPurchaseTransactions)
        Public ReadOnly Property ImportPurchaseTransactions() As Boolean
            Get
                Return GetProperty(_ImportPurchaseTransactionsProperty)
            End Get
        End Property

        Private Shared ReadOnly _IncludePurchaseCreditsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludePurchaseCredits)
        Public ReadOnly Property IncludePurchaseCredits() As Boolean
            Get
                Return GetProperty(_IncludePurchaseCreditsProperty)
            End Get
        End Property

        Private Shared ReadOnly _IncludeAllSuppliersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeAllSuppliers)
        Public ReadOnly Property IncludeAllSuppliers() As Boolean
            Get
                Return GetProperty(_IncludeAllSuppliersProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled through LoadPropertyConvert from a parsed integer, so the stored number becomes
        ''' the enum member with that value; an unparsable column gives the member for 0.
        ''' </summary>
        Private Shared ReadOnly _BagDepositChoiceProperty As PropertyInfo(Of Defaults.BagDepositOption) = RegisterProperty(Of Defaults.BagDepositOption)(Function(c) c.BagDepositChoice)
        Public ReadOnly Property BagDepositChoice() As Defaults.BagDepositOption
            Get
                Return GetProperty(_BagDepositChoiceProperty)
            End Get
        End Property

        ''' <summary>
        ''' A new empty list is created on each fetch and filled only when IncludeAllSuppliers is
        ''' False; when all suppliers are included it stays empty.
        ''' </summary>
        Private Shared ReadOnly _SelectedSuppliersProperty As PropertyInfo(Of List(Of String)) = RegisterProperty(Of List(Of String))(Function(c) c.SelectedSuppliers)
        Public ReadOnly Property SelectedSuppliers() As List(Of String)
            Get
                Return GetProperty(_SelectedSuppliersProperty)
            End Get
        End Property

        Private Shared ReadOnly _StoreMapsProperty As PropertyInfo(Of StoreMapInfoList) = RegisterProperty(Of StoreMapInfoList)(Function(c) c.StoreMaps)
        Public ReadOnly Property StoreMaps() As StoreMapInfoList
            Get
                Return GetProperty(_StoreMapsProperty)
            End Get
        End Property

        Private Shared ReadOnly _DefaultAnalysisCodeProperty As PropertyInfo(Of AnalysisCodeDetailInfo) = RegisterProperty(Of AnalysisCodeDetailInfo)(Function(c) c.DefaultAnalysisCode)
        Public ReadOnly Property DefaultAnalysisCode() As AnalysisCodeDetailInfo
            Get
                Return GetProperty(_DefaultAnalysisCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DefaultProjectProperty As PropertyInfo(Of ProjectDetailInfo) = RegisterProperty(Of ProjectDetailInfo)(Function(c) c.DefaultProject)
        Public ReadOnly Property DefaultProject() As ProjectDetailInfo
            Get
                Return GetProperty(_DefaultProjectProperty)
            End Get
        End Property
#End Region

#Region " Computed Properties "

        ''' <summary>
        ''' Path.Combine appends the subfolder to ImportPath; for example, "D:\Imports" gives
        ''' "D:\Imports\Input".
        ''' </summary>
        Public ReadOnly Property ImportInputPath As String
            Get
                Return Path.Combine(ImportPath, "Input")
            End Get
        End Property

        Public ReadOnly Property ImportInputInvalidPath As String
            Get
                ' The relative part holds a backslash, so "D:\Imports" gives
                ' "D:\Imports\Input\Invalid", two levels down.
                Return Path.Combine(ImportPath, "Input\Invalid")
            End Get
        End Property

        Public ReadOnly Property ImportOutputPath As String
            Get
                Return Path.Combine(ImportPath, "Output")
            End Get
        End Property

        Public ReadOnly Property ImportOutputProcessedPath As String
            Get
                Return Path.Combine(ImportPath, "Output\Processed")
            End Get
        End Property

        Public ReadOnly Property OutputReportPath As String
            Get
                Return Path.Combine(ImportPath, "Output\Report")
            End Get
        End Property

        ''' <summary>
        ''' The blank check runs first, so Directory.Exists is never asked about an empty or
        ''' whitespace path. The sibling checks below rebuild the same relative folders rather than
        ''' calling the path properties, so a folder name changed in one place must be changed in
        ''' both.
        ''' </summary>
        Public Function ImportPathExists() As Boolean
            Return Not String.IsNullOrWhiteSpace(ImportPath) AndAlso Directory.Exists(ImportPath)
        End Function

        Public Function ImportInputPathExists() As Boolean
            Return Not String.IsNullOrWhiteSpace(ImportPath) AndAlso Directory.Exists(Path.Combine(ImportPath, "Input"))
        End Function

        Public Function ImportOutputPathExists() As Boolean
            Return Not String.IsNullOrWhiteSpace(ImportPath) AndAlso Directory.Exists(Path.Combine(ImportPath, "Output"))
        End Function

        Public Function OutputReportPathExists() As Boolean
            Return Not String.IsNullOrWhiteSpace(ImportPath) AndAlso Directory.Exists(Path.Combine(ImportPath, "Output\Report"))
        End Function

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' The first call fetches, and later calls return the same instance until InvalidateCache
        ''' clears it. If the fetch throws, for example when no defaults row exists, the cache stays
        ''' Nothing and the next call tries again.
        ''' </summary>
        Public Shared Function GetCachedObject() As DefaultInfo
            If cachedObject Is Nothing Then
                cachedObject = DataPortal.Fetch(Of DefaultInfo)()
            End If
            Return cachedObject
        End Function

        ''' <summary>
        ''' Callers get a fresh copy only when CacheHelper reports that a refresh is required;
        ''' otherwise the existing cached instance is returned unchanged.
        ''' </summary>
        Public Shared Function GetObject() As DefaultInfo
            InvalidateCache()
            Return GetCachedObject()
        End Function

        ''' <summary>
        ''' Passing True drops any cached instance unconditionally, so the next GetCachedObject or
        ''' GetObject reads the database.
        ''' </summary>
        Public Shared Sub InvalidateCache(Optional ByVal Force As Boolean = False)
            ' Without Force, the cache is cleared only when CacheHelper reports that the
            ' "RENBEVIKDefaults" key needs a refresh since _retrievedOn. An absent cache stays
            ' absent.
            If Force OrElse (cachedObject IsNot Nothing AndAlso CacheHelper.RefreshRequired("RENBEVIKDefaults", cachedObject._retrievedOn)) Then
                cachedObject = Nothing
            End If
        End Sub
#End Region

#Region " Data Access "
        ''' <summary>
        ''' Called by the data portal during DataPortal.Fetch. It opens a platform connection and
        ''' uses one command for both queries.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0}", "[renbevik].[DefaultsExpanded]")
                    Using reader = New ExtendedSafeDataReader(command.ExecuteReader)
                        ' Only the first row of the view is read; any further rows are ignored.
                        If Not reader.Read Then
                            ' A missing row means the defaults are not set up. The exception
                            ' leaves DataPortal.Fetch, so no instance is cached.
                            Throw New DoesNotExistException(Me.GetType)
                        Else
                            With reader
                                LoadProperty(_ImportPathProperty, .GetString("ImportPath"))
                                ' tmp is reused for several columns. Integer.TryParse sets it to 0
                                ' on failure, so a bad value never carries over from an earlier
                                ' column; for example, ArchiveDays "abc" loads 0.
                                Dim tmp As Integer
                                Integer.TryParse(.GetString("ArchiveDays"), tmp)
                                LoadProperty(_ArchiveProcessedFilesOlderThanDaysProperty, tmp)
                                Integer.TryParse(.GetString("DefaultAnalysisCode"), tmp)
                                ' Each parsed id is resolved into a detail object here, so every
                                ' fetch of the defaults also runs these lookups.
                                LoadProperty(_DefaultAnalysisCodeProperty, AnalysisCodeDetailInfo.GetObject(tmp))
                                Integer.TryParse(.GetString("DefaultProject"), tmp)
                                LoadProperty(_DefaultProjectProperty, ProjectDetailInfo.GetObject(tmp))
                                ' Boolean.TryParse accepts only the text "True" or "False"
                                ' (case-insensitive, surrounding whitespace allowed) and gives
                                ' False otherwise; a column holding "1" therefore loads False.
                                Dim tmpB As Boolean
                                Boolean.TryParse(.GetString("ImportSalesJournals"), tmpB)
                                LoadProperty(_ImportSalesJournalsProperty, tmpB)
                                Boolean.TryParse(.GetString("ImportPettyCashJournals"), tmpB)
                                LoadProperty(_ImportPettyCashJournalsProperty, tmpB)
                                Boolean.TryParse(.GetString("ImportMonthEndJournals"), tmpB)
                                LoadProperty(_ImportMonthEndJournalsProperty, tmpB)
                                Boolean.TryParse(.GetString("ImportPurchaseTransactions"), tmpB)
                                LoadProperty(_ImportPurchaseTransactionsProperty, tmpB)
                                Boolean.TryParse(.GetString("IncludePurchaseCredits"), tmpB)
                                LoadProperty(_IncludePurchaseCreditsProperty, tmpB)
                                Boolean.TryParse(.GetString("IncludeAllSuppliers"), tmpB)
                                LoadProperty(_IncludeAllSuppliersProperty, tmpB)
                                Integer.TryParse(.GetString("BagDepositChoice"), tmp)
                                LoadPropertyConvert(_BagDepositChoiceProperty, tmp)
                                ' Store maps come from their own list fetch, not from the defaults
                                ' row.
                                LoadProperty(_StoreMapsProperty, StoreMapInfoList.GetList)
                                ' Starts an empty list here so that the supplier query below has
                                ' something to append to.
                                LoadProperty(_SelectedSuppliersProperty, New List(Of String))
                            End With
                        End If
                    End Using

                    ' Runs after the first reader's Using block has closed it, so the same command
                    ' can execute again on the open connection.
                    If Not IncludeAllSuppliers Then
                        ' Yields SELECT Code FROM [cr].[Supplier] WHERE RENBEVIKSelected = 1, the
                        ' supplier codes chosen for import.
                        command.CommandText = String.Format("SELECT {0} FROM {1} WHERE {2} = 1", "Code", "[cr].[Supplier]", "RENBEVIKSelected")
                        Using reader = New ExtendedSafeDataReader(command.ExecuteReader)
                            While reader.Read
                                ' Codes are appended in the order the database returns them,
                                ' because the query has no ORDER BY.
                                SelectedSuppliers.Add(reader.GetString("Code"))
                            End While
                        End Using
                    End If
                End Using
            End Using
        End Sub

#End Region

    End Class
End Namespace
