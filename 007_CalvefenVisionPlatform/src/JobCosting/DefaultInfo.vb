' Loads the job-costing default settings from one database row and serves them as a read-only CSLA
' object, keeping a single copy in a shared field. GetCachedObject returns that copy and fetches
' it only when it is empty. GetObject first calls InvalidateCache, which drops the copy when the
' cache helper reports that the "JobCostingDefaults" key needs a refresh given the copy's
' retrieval time. The fetch reads the row, lets licence rights override the project and post-by
' settings, and parses text columns into typed values. It also counts active jobs to set a lookup
' flag.
Imports Csla

Imports Calvefen.Vision.Platform.Core

Namespace JobCosting

    ''' <summary>
    ''' Serializable so the CSLA data portal can move the fetched instance between the server side
    ''' that runs DataPortal_Fetch and the caller.
    ''' </summary>
    <Serializable()> _
    Public Class DefaultInfo
        Inherits ReadOnlyBase(Of DefaultInfo)

#Region " Static Methods "

        ''' <summary>
        ''' The one shared instance for the whole application domain. It is Nothing before the first
        ''' fetch and again after InvalidateCache clears it.
        ''' </summary>
        Private Shared cachedObject As DefaultInfo = Nothing

        ''' <summary>
        ''' Does not check whether the copy is stale. Once filled, the same instance is returned
        ''' until InvalidateCache clears the field, so callers that want current settings should go
        ''' through GetObject.
        ''' </summary>
        Friend Shared Function GetCachedObject() As DefaultInfo
            If cachedObject Is Nothing Then
                cachedObject = DataPortal.Fetch(Of DefaultInfo)()
            End If
            Return cachedObject
        End Function

        ''' <summary>
        ''' Runs the staleness check before reading the cache. If no refresh is required, the
        ''' existing instance comes back without touching the database; otherwise the cleared field
        ''' makes GetCachedObject fetch a new one.
        ''' </summary>
        Friend Shared Function GetObject() As DefaultInfo
            InvalidateCache()
            Return GetCachedObject()
        End Function

        ''' <summary>
        ''' Clears the cache only when an instance exists and the cache helper says the key needs a
        ''' refresh, judged against that instance's _retrievedOn. With an empty cache it does
        ''' nothing, and the next GetCachedObject fetches anyway.
        ''' </summary>
        Friend Shared Sub InvalidateCache(Optional ByVal Force As Boolean = False)
            If cachedObject IsNot Nothing AndAlso Cache.CacheHelper.RefreshRequired("JobCostingDefaults", cachedObject._retrievedOn) Then
                cachedObject = Nothing
            End If
        End Sub

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Starts as the construction time, then DataPortal_Fetch overwrites it with the row's
        ''' RetrieveDate. The refresh check in InvalidateCache therefore compares against the
        ''' database-supplied time.
        ''' </summary>
        Private _retrievedOn As DateTime = DateTime.Now


        ''' <summary>
        ''' Holds a flags value. AvailablePostByMethods tests each candidate against it with
        ''' HasFlag, so several methods can be enabled at once.
        ''' </summary>
        Private Shared ReadOnly _PostByMethodProperty As PropertyInfo(Of Core.Enumerations.JobPostByMethod) = RegisterProperty(Of Core.Enumerations.JobPostByMethod)(Function(c) c.PostByMethod)
        Public ReadOnly Property PostByMethod() As Core.Enumerations.JobPostByMethod
            Get
                Return GetProperty(_PostByMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _AvalailablePostByMethodsProperty As PropertyInfo(Of List(Of Platform.Core.Enumerations.JobPostByMethod)) = RegisterProperty(Of List(Of Platform.Core.Enumerations.JobPostByMethod))(Function(c) c.AvailablePostByMethods)
        Public ReadOnly Property AvailablePostByMethods() As List(Of Platform.Core.Enumerations.JobPostByMethod)
            Get

                ' Builds the fixed candidate list once per instance. After the first read the
                ' field exists in the field manager, so later reads skip this block.
                If Not FieldManager.FieldExists(_AvalailablePostByMethodsProperty) Then
                    LoadProperty(_AvalailablePostByMethodsProperty, New List(Of Platform.Core.Enumerations.JobPostByMethod) _
                             From {Enumerations.JobPostByMethod.JobGroup,
                                   Enumerations.JobPostByMethod.Stage,
                                   Enumerations.JobPostByMethod.CostCentre})
                End If

                ' Keeps the candidates whose flags are all set in PostByMethod, in the fixed
                ' list's order. For example, a value combining JobGroup and Stage yields
                ' {JobGroup, Stage}. ToList returns a new list on each call, so changing the
                ' result does not alter the stored candidates.
                Return (From postByMethod In GetProperty(_AvalailablePostByMethodsProperty)
                        Where Me.PostByMethod.HasFlag(postByMethod)).ToList()

            End Get
        End Property

        ''' <summary>
        ''' Forced to None during the fetch when the licence lacks project maintenance, whatever the
        ''' row holds.
        ''' </summary>
        Private Shared ReadOnly _ProjectLevelProperty As PropertyInfo(Of Core.Enumerations.TransactionLevelMethod) = RegisterProperty(Of Core.Enumerations.TransactionLevelMethod)(Function(c) c.ProjectLevel)
        Public ReadOnly Property ProjectLevel() As Core.Enumerations.TransactionLevelMethod
            Get
                Return GetProperty(_ProjectLevelProperty)
            End Get
        End Property

        ''' <summary>
        ''' Forced to False alongside ProjectLevel when project maintenance is not licensed.
        ''' </summary>
        Private Shared ReadOnly _ForceProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceProject)
        Public ReadOnly Property ForceProject() As Boolean
            Get
                Return GetProperty(_ForceProjectProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeLevelProperty As PropertyInfo(Of Core.Enumerations.TransactionLevelMethod) = RegisterProperty(Of Core.Enumerations.TransactionLevelMethod)(Function(c) c.AnalysisCodeLevel)
        Public ReadOnly Property AnalysisCodeLevel() As Core.Enumerations.TransactionLevelMethod
            Get
                Return GetProperty(_AnalysisCodeLevelProperty)
            End Get
        End Property

        Private Shared ReadOnly _ForceAnalysisCodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceAnalysisCode)
        Public ReadOnly Property ForceAnalysisCode() As Boolean
            Get
                Return GetProperty(_ForceAnalysisCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesRepLevelProperty As PropertyInfo(Of Core.Enumerations.TransactionLevelMethod) = RegisterProperty(Of Core.Enumerations.TransactionLevelMethod)(Function(c) c.SalesRepLevel)
        Public ReadOnly Property SalesRepLevel() As Core.Enumerations.TransactionLevelMethod
            Get
                Return GetProperty(_SalesRepLevelProperty)
            End Get
        End Property

        Private Shared ReadOnly _ForceSalesRepProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceSalesRep)
        Public ReadOnly Property ForceSalesRep() As Boolean
            Get
                Return GetProperty(_ForceSalesRepProperty)
            End Get
        End Property

        Private Shared ReadOnly _ShowAutoPostingScreenProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowAutoPostingScreen)
        Public ReadOnly Property ShowAutoPostingScreen() As Boolean
            Get
                Return GetProperty(_ShowAutoPostingScreenProperty)
            End Get
        End Property

        Private Shared ReadOnly _UsingExternalLabourTypesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UsingExternalLabourTypes)
        Public ReadOnly Property UsingExternalLabourTypes() As Boolean
            Get
                Return GetProperty(_UsingExternalLabourTypesProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobLookupPerformanceStateEnabledProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobLookupPerformanceStateEnabled)
        ''' <summary>
        ''' True when more than 100000 active jobs existed at fetch time. The value is recomputed
        ''' only when the object is fetched again.
        ''' </summary>
        Public Overridable ReadOnly Property JobLookupPerformanceStateEnabled() As Boolean
            Get
                Return GetProperty(_JobLookupPerformanceStateEnabledProperty)
            End Get
        End Property

        Private Shared ReadOnly _CashbookTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CashbookTaxCode)
        Public ReadOnly Property CashbookTaxCode() As Integer
            Get
                Return GetProperty(_CashbookTaxCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Fixed at 2 and never read from the database, so it is the same for every company.
        ''' </summary>
        Public ReadOnly Property LabourQuantityPrecision() As Integer
            Get
                Return 2
            End Get
        End Property

        ''' <summary>
        ''' Like the other account properties below, this is 0 when the column text does not parse
        ''' as an integer.
        ''' </summary>
        Private Shared ReadOnly _GroupDefaultSalesAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.GroupDefaultSalesAccount)
        Public ReadOnly Property GroupDefaultSalesAccount() As Integer
            Get
                Return GetProperty(_GroupDefaultSalesAccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _GroupDefaultPurchasesAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.GroupDefaultPurchasesAccount)
        Public ReadOnly Property GroupDefaultPurchasesAccount() As Integer
            Get
                Return GetProperty(_GroupDefaultPurchasesAccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _GroupDefaultClosingWIPAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.GroupDefaultClosingWIPAccount)
        Public ReadOnly Property GroupDefaultClosingWIPAccount() As Integer
            Get
                Return GetProperty(_GroupDefaultClosingWIPAccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _GroupDefaultBalanceSheetWIPAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.GroupDefaultBalanceSheetWIPAccount)
        Public ReadOnly Property GroupDefaultBalanceSheetWIPAccount() As Integer
            Get
                Return GetProperty(_GroupDefaultBalanceSheetWIPAccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _StageDefaultSalesAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StageDefaultSalesAccount)
        Public ReadOnly Property StageDefaultSalesAccount() As Integer
            Get
                Return GetProperty(_StageDefaultSalesAccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _StageDefaultPurchasesAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StageDefaultPurchasesAccount)
        Public ReadOnly Property StageDefaultPurchasesAccount() As Integer
            Get
                Return GetProperty(_StageDefaultPurchasesAccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _StageDefaultClosingWIPAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StageDefaultClosingWIPAccount)
        Public ReadOnly Property StageDefaultClosingWIPAccount() As Integer
            Get
                Return GetProperty(_StageDefaultClosingWIPAccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _StageDefaultBalanceSheetWIPAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StageDefaultBalanceSheetWIPAccount)
        Public ReadOnly Property StageDefaultBalanceSheetWIPAccount() As Integer
            Get
                Return GetProperty(_StageDefaultBalanceSheetWIPAccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCentreDefaultSalesAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCentreDefaultSalesAccount)
        Public ReadOnly Property CostCentreDefaultSalesAccount() As Integer
            Get
                Return GetProperty(_CostCentreDefaultSalesAccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCentreDefaultPurchasesAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCentreDefaultPurchasesAccount)
        Public ReadOnly Property CostCentreDefaultPurchasesAccount() As Integer
            Get
                Return GetProperty(_CostCentreDefaultPurchasesAccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCentreDefaultClosingWIPAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCentreDefaultClosingWIPAccount)
        Public ReadOnly Property CostCentreDefaultClosingWIPAccount() As Integer
            Get
                Return GetProperty(_CostCentreDefaultClosingWIPAccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCentreDefaultBalanceSheetWIPAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCentreDefaultBalanceSheetWIPAccount)
        Public ReadOnly Property CostCentreDefaultBalanceSheetWIPAccount() As Integer
            Get
                Return GetProperty(_CostCentreDefaultBalanceSheetWIPAccountProperty)
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Private so instances are created only through the data portal fetch that GetCachedObject
        ''' triggers.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads only the first row of the defaults view through the platform connection. An empty
        ''' result raises DoesNotExistException, which leaves the cache empty because the assignment
        ''' in GetCachedObject never completes.
        ''' </summary>
        Private Sub DataPortal_Fetch()

            Using connection = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = connection.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0}", "[jc].[DefaultsExpanded]")

                    Using reader As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not reader.Read Then
                            Throw New Core.Exception.DoesNotExistException(Me.GetType)
                        End If

                        With reader

                            ' Both scratch variables are reused for every column. Each TryParse
                            ' writes 0 or False on failure, so an unparseable column yields that
                            ' default rather than the previous column's value.
                            Dim state As Integer
                            Dim convState As Boolean

                            ' The licence check decides whether the project settings come from the
                            ' row or are fixed.
                            If Licensing.LicenseRights.ModuleRights.HasProjectMaintenance Then

                                ' The TryParse result is ignored, so text that does not parse
                                ' loads as 0 converted to the enum.
                                Integer.TryParse(.GetString("ProjectLevel"), state)
                                LoadPropertyConvert(Of Core.Enumerations.TransactionLevelMethod, Integer)(_ProjectLevelProperty, state)

                                Boolean.TryParse(.GetString("ForceProject"), convState)
                                LoadProperty(_ForceProjectProperty, convState)

                            Else
                                ' Without the project maintenance right, project tracking is
                                ' switched off regardless of what the database stores.
                                LoadProperty(_ProjectLevelProperty, Enumerations.TransactionLevelMethod.None)
                                LoadProperty(_ForceProjectProperty, False)

                            End If

                            ' The analysis code and sales rep settings are read unconditionally,
                            ' unlike the project settings above.
                            Integer.TryParse(.GetString("AnalysisCodeLevel"), state)
                            LoadPropertyConvert(Of Core.Enumerations.TransactionLevelMethod, Integer)(_AnalysisCodeLevelProperty, state)

                            Boolean.TryParse(.GetString("ForceAnalysisCode"), convState)
                            LoadProperty(_ForceAnalysisCodeProperty, convState)

                            Integer.TryParse(.GetString("SalesRepLevel"), state)
                            LoadPropertyConvert(Of Core.Enumerations.TransactionLevelMethod, Integer)(_SalesRepLevelProperty, state)

                            Boolean.TryParse(.GetString("ForceSalesRep"), convState)
                            LoadProperty(_ForceSalesRepProperty, convState)

                            Boolean.TryParse(.GetString("ShowAutoPostingScreen"), convState)
                            LoadProperty(_ShowAutoPostingScreenProperty, convState)

                            Boolean.TryParse(.GetString("UsingExternalLabourTypes"), convState)
                            LoadProperty(_UsingExternalLabourTypesProperty, convState)

                            ' Without the advanced jobs right, the row's PostByMethod is ignored
                            ' and JobGroup is used, so AvailablePostByMethods then lists JobGroup.
                            If Licensing.LicenseRights.ModuleRights.HasAdvancedJobs Then

                                Integer.TryParse(.GetString("PostByMethod"), state)

                            Else
                                ' Converts the enum to its integer value so both branches can pass
                                ' through the same LoadPropertyConvert call below.
                                state = Convert.ToInt32(Core.Enumerations.JobPostByMethod.JobGroup)

                            End If

                            ' Converts the integer back into the flags enum. Combined values read
                            ' from the row are kept as they are.
                            LoadPropertyConvert(Of Core.Enumerations.JobPostByMethod, Integer)(_PostByMethodProperty, state)

                            Integer.TryParse(.GetString("GroupDefaultSalesAccount"), state)
                            LoadProperty(_GroupDefaultSalesAccountProperty, state)

                            Integer.TryParse(.GetString("GroupDefaultPurchasesAccount"), state)
                            LoadProperty(_GroupDefaultPurchasesAccountProperty, state)

                            Integer.TryParse(.GetString("GroupDefaultBalanceSheetWIPAccount"), state)
                            LoadProperty(_GroupDefaultBalanceSheetWIPAccountProperty, state)

                            ' The closing WIP columns are read under names ending in "Acccount".
                            ' Each string must match the view's column name, not the property
                            ' name.
                            Integer.TryParse(.GetString("GroupDefaultClosingWIPAcccount"), state)
                            LoadProperty(_GroupDefaultClosingWIPAccountProperty, state)

                            Integer.TryParse(.GetString("StageDefaultSalesAccount"), state)
                            LoadProperty(_StageDefaultSalesAccountProperty, state)

                            Integer.TryParse(.GetString("StageDefaultPurchasesAccount"), state)
                            LoadProperty(_StageDefaultPurchasesAccountProperty, state)

                            Integer.TryParse(.GetString("StageDefaultBalanceSheetWIPAccount"), state)
                            LoadProperty(_StageDefaultBalanceSheetWIPAccountProperty, state)

                            ' Uses the same column spelling as the group closing WIP column, for
                            ' the stage level.
                            Integer.TryParse(.GetString("StageDefaultClosingWIPAcccount"), state)
                            LoadProperty(_StageDefaultClosingWIPAccountProperty, state)

                            Integer.TryParse(.GetString("CostCentreDefaultSalesAccount"), state)
                            LoadProperty(_CostCentreDefaultSalesAccountProperty, state)

                            Integer.TryParse(.GetString("CostCentreDefaultPurchasesAccount"), state)
                            LoadProperty(_CostCentreDefaultPurchasesAccountProperty, state)

                            Integer.TryParse(.GetString("CostCentreDefaultBalanceSheetWIPAccount"), state)
                            LoadProperty(_CostCentreDefaultBalanceSheetWIPAccountProperty, state)

                            ' Uses the same column spelling as the group and stage closing WIP
                            ' columns, for the cost centre level.
                            Integer.TryParse(.GetString("CostCentreDefaultClosingWIPAcccount"), state)
                            LoadProperty(_CostCentreDefaultClosingWIPAccountProperty, state)

                            ' A separate scalar query counts jobs with IsActive = 1. The
                            ' comparison is strict: 100001 active jobs gives True, while exactly
                            ' 100000 gives False.
                            LoadProperty(_JobLookupPerformanceStateEnabledProperty, Core.Data.ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = 1", "[jc].[Job]", "IsActive")) > 100000)

                            ' Read after the job count, but it depends only on the row, so the
                            ' order has no effect on its value.
                            Integer.TryParse(.GetString("CashbookTaxCode"), state)
                            LoadProperty(_CashbookTaxCodeProperty, state)

                            ' Replaces the construction-time default with the row's time stamp,
                            ' and InvalidateCache later measures staleness against it.
                            _retrievedOn = .GetDateTime("RetrieveDate")

                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class
End Namespace
