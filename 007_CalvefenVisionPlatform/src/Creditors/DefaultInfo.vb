' Loads the creditor default settings from the single row of a database view and keeps one shared
' copy for reuse. GetObject first calls InvalidateCache, which drops the shared copy only when
' CacheHelper reports that the "CreditorDefaults" key needs a refresh since that copy's retrieval
' time; GetCachedObject then returns the surviving copy or fetches a new one through the data
' portal. DataPortal_Fetch reads every column as text and parses it, so bad or unparseable values
' load as zero or False rather than failing. Project-related settings come from the row only when
' the licence includes project maintenance, and the retrieval timestamp stored on the row drives
' the cache check.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Licensing

Namespace Creditors
''' <summary>
''' Read-only object whose values are set only inside DataPortal_Fetch through LoadProperty, so
''' callers see a snapshot that changes only when the shared copy is replaced.
''' </summary>
<Serializable()>
Public Class DefaultInfo
    Inherits ReadOnlyBase(Of DefaultInfo)

#Region " Business Properties and Methods "
    Private Shared ReadOnly _TaxableTaxCodeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.TaxableTaxCode)
    ''' <summary>
    ''' Gets the <see cref="TaxableTaxCode"/> field value.
    ''' </summary>
    Public ReadOnly Property TaxableTaxCode() As Int32
        Get
            Return GetProperty(_TaxableTaxCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _NonTaxableTaxCodeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.NonTaxableTaxCode)
    ''' <summary>
    ''' Gets the <see cref="NonTaxableTaxCode"/> field value.
    ''' </summary>
    Public ReadOnly Property NonTaxableTaxCode() As Int32
        Get
            Return GetProperty(_NonTaxableTaxCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _ImportTaxCodeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.ImportTaxCode)
    ''' <summary>
    ''' Gets the <see cref="ImportTaxCode"/> field value.
    ''' </summary>
    Public ReadOnly Property ImportTaxCode() As Int32
        Get
            Return GetProperty(_ImportTaxCodeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Taken from the row only under a project maintenance licence; otherwise this is always
    ''' TransactionLevelMethod.None.
    ''' </summary>
    Private Shared ReadOnly _ProjectLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.ProjectLevel)
    ''' <summary>
    ''' Gets the <see cref="ProjectLevel"/> field value.
    ''' </summary>
    Public ReadOnly Property ProjectLevel() As TransactionLevelMethod
        Get
            Return GetProperty(_ProjectLevelProperty)
        End Get
    End Property

    ''' <summary>
    ''' Taken from the row only under a project maintenance licence; otherwise always False.
    ''' </summary>
    Private Shared ReadOnly _ForceProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceProject)
    ''' <summary>
    ''' Gets the <see cref="ForceProject"/> field value.
    ''' </summary>
    Public ReadOnly Property ForceProject() As Boolean
        Get
            Return GetProperty(_ForceProjectProperty)
        End Get
    End Property

    Private Shared ReadOnly _AnalysisCodeLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.AnalysisCodeLevel)
    ''' <summary>
    ''' Gets the <see cref="AnalysisCodeLevel"/> field value.
    ''' </summary>
    Public ReadOnly Property AnalysisCodeLevel() As TransactionLevelMethod
        Get
            Return GetProperty(_AnalysisCodeLevelProperty)
        End Get
    End Property

    Private Shared ReadOnly _ForceAnalysisCodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceAnalysisCode)
    ''' <summary>
    ''' Gets the <see cref="ForceAnalysisCode"/> field value.
    ''' </summary>
    Public ReadOnly Property ForceAnalysisCode() As Boolean
        Get
            Return GetProperty(_ForceAnalysisCodeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Same licence rule as ProjectLevel: without project maintenance this is
    ''' TransactionLevelMethod.None.
    ''' </summary>
    Private Shared ReadOnly _JournalProjectLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.JournalProjectLevel)
    ''' <summary>
    ''' Gets the <see cref="JournalProjectLevel"/> field value.
    ''' </summary>
    Public ReadOnly Property JournalProjectLevel() As TransactionLevelMethod
        Get
            Return GetProperty(_JournalProjectLevelProperty)
        End Get
    End Property

    ''' <summary>
    ''' Same licence rule as ForceProject: without project maintenance this is False.
    ''' </summary>
    Private Shared ReadOnly _ForceJournalProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceJournalProject)
    ''' <summary>
    ''' Gets the <see cref="ForceJournalProject"/> field value.
    ''' </summary>
    Public ReadOnly Property ForceJournalProject() As Boolean
        Get
            Return GetProperty(_ForceJournalProjectProperty)
        End Get
    End Property

    Private Shared ReadOnly _JournalAnalysisCodeLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.JournalAnalysisCodeLevel)
    ''' <summary>
    ''' Gets the <see cref="JournalAnalysisCodeLevel"/> field value.
    ''' </summary>
    Public ReadOnly Property JournalAnalysisCodeLevel() As TransactionLevelMethod
        Get
            Return GetProperty(_JournalAnalysisCodeLevelProperty)
        End Get
    End Property

    Private Shared ReadOnly _ForceJournalAnalysisCodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceJournalAnalysisCode)
    ''' <summary>
    ''' Gets the <see cref="ForceJournalAnalysisCode"/> field value.
    ''' </summary>
    Public ReadOnly Property ForceJournalAnalysisCode() As Boolean
        Get
            Return GetProperty(_ForceJournalAnalysisCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _ShowAutoPostingScreenProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowAutoPostingScreen)
    ''' <summary>
    ''' Gets the <see cref="ShowAutoPostingScreen"/> field value.
    ''' </summary>
    Public ReadOnly Property ShowAutoPostingScreen() As Boolean
        Get
            Return GetProperty(_ShowAutoPostingScreenProperty)
        End Get
    End Property

    ''' <summary>
    ''' Parsed from text, so an empty or non-numeric column value gives 0.
    ''' </summary>
    Private Shared ReadOnly _TradingTermProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.TradingTerm)
    ''' <summary>
    ''' Gets the <see cref="TradingTerm"/> field value.
    ''' </summary>
    Public ReadOnly Property TradingTerm() As Int32
        Get
            Return GetProperty(_TradingTermProperty)
        End Get
    End Property

    Private Shared ReadOnly _PromptPaymentDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PromptPaymentDiscount)
    ''' <summary>
    ''' Gets the <see cref="PromptPaymentDiscount"/> field value.
    ''' </summary>
    Public ReadOnly Property PromptPaymentDiscount() As Decimal
        Get
            Return GetProperty(_PromptPaymentDiscountProperty)
        End Get
    End Property

    ''' <summary>
    ''' The only text setting, loaded as read with no parsing step.
    ''' </summary>
    Private Shared ReadOnly _PromptPaymentTextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PromptPaymentText)
    ''' <summary>
    ''' Gets the <see cref="PromptPaymentText"/> field value.
    ''' </summary>
    Public ReadOnly Property PromptPaymentText() As String
        Get
            Return GetProperty(_PromptPaymentTextProperty)
        End Get
    End Property

    ''' <summary>
    ''' Stored in the row as an integer and converted to the enum on load.
    ''' </summary>
    Private Shared ReadOnly _WithholdingAmountWithheldMethodProperty As PropertyInfo(Of WithholdingAmountWithheldMethod) = RegisterProperty(Of WithholdingAmountWithheldMethod)(Function(c) c.WithholdingAmountWithheldMethod)
    ''' <summary>
    ''' Gets the <see cref="WithholdingAmountWithheldMethod"/> field value.
    ''' </summary>
    Public ReadOnly Property WithholdingAmountWithheldMethod() As WithholdingAmountWithheldMethod
        Get
            Return GetProperty(_WithholdingAmountWithheldMethodProperty)
        End Get
    End Property

    Private Shared ReadOnly _WithholdingAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldRate)
    ''' <summary>
    ''' Gets the <see cref="WithholdingAmountWithheldRate"/> field value.
    ''' </summary>
    Public ReadOnly Property WithholdingAmountWithheldRate() As Decimal
        Get
            Return GetProperty(_WithholdingAmountWithheldRateProperty)
        End Get
    End Property

    Private Shared ReadOnly _WithholdingAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMinimumThreshold)
    ''' <summary>
    ''' Gets the <see cref="WithholdingAmountWithheldMinimumThreshold"/> field value.
    ''' </summary>
    Public ReadOnly Property WithholdingAmountWithheldMinimumThreshold() As Decimal
        Get
            Return GetProperty(_WithholdingAmountWithheldMinimumThresholdProperty)
        End Get
    End Property

    Private Shared ReadOnly _WithholdingAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMaximumThreshold)
    ''' <summary>
    ''' Gets the <see cref="WithholdingAmountWithheldMaximumThreshold"/> field value.
    ''' </summary>
    Public ReadOnly Property WithholdingAmountWithheldMaximumThreshold() As Decimal
        Get
            Return GetProperty(_WithholdingAmountWithheldMaximumThresholdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Not read from the defaults row; computed from a count of active suppliers at fetch time.
    ''' </summary>
    Private Shared ReadOnly _SupplierLookupPerformanceStateEnabledProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SupplierLookupPerformanceStateEnabled)

    ''' <summary>
    ''' True when the active supplier count exceeds 100000, so it reflects supplier numbers as of
    ''' the last fetch, not the current count.
    ''' </summary>
    Public Overridable ReadOnly Property SupplierLookupPerformanceStateEnabled() As Boolean
        Get
            Return GetProperty(_SupplierLookupPerformanceStateEnabledProperty)
        End Get
    End Property

    Private Shared ReadOnly _AutoCreateOrderFromRequisitionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AutoCreateOrderFromRequisition)
    ''' <summary>
    ''' Gets the <see cref="AutoCreateOrderFromRequisition"/> field value.
    ''' </summary>
    Public ReadOnly Property AutoCreateOrderFromRequisition() As Boolean
        Get
            Return GetProperty(_AutoCreateOrderFromRequisitionProperty)
        End Get
    End Property

    Private Shared ReadOnly _EnterOrderDetailsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EnterOrderDetails)
    ''' <summary>
    ''' Gets the <see cref="EnterOrderDetails"/> field value.
    ''' </summary>
    Public ReadOnly Property EnterOrderDetails() As Boolean
        Get
            Return GetProperty(_EnterOrderDetailsProperty)
        End Get
    End Property

    Private Shared ReadOnly _AutoAllocateOnSuggestOrderProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AutoAllocateOnSuggestOrder)
    ''' <summary>
    ''' Gets the <see cref="AutoAllocateOnSuggestOrder"/> field value.
    ''' </summary>
    Public ReadOnly Property AutoAllocateOnSuggestOrder() As Boolean
        Get
            Return GetProperty(_AutoAllocateOnSuggestOrderProperty)
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Stamps the object with the current time; DataPortal_Fetch later replaces this with the row's
    ''' RetrieveDate, so a successfully fetched object carries the stored timestamp instead.
    ''' </summary>
    Public Sub New()
        _retrievedOn = DateTime.Now
    End Sub
#End Region

#Region " Data Access "

    ''' <summary>
    ''' Timestamp that InvalidateCache hands to CacheHelper.RefreshRequired to decide whether the
    ''' shared copy is stale.
    ''' </summary>
    Private _retrievedOn As DateTime

    'Create the cached object
    Private Shared cachedObject As DefaultInfo = Nothing

    ''' <summary>
    ''' Returns the shared copy, fetching and storing one when none exists. The shared field is read
    ''' once into a local so the null check and the return use the same reference even if
    ''' InvalidateCache clears the field in between. When the field is empty, each caller that gets
    ''' here fetches its own object, and whichever assignment runs last is the one kept.
    ''' </summary>
    Friend Shared Function GetCachedObject() As DefaultInfo
        Dim current As DefaultInfo = cachedObject
        If current Is Nothing Then
            current = DataPortal.Fetch(Of DefaultInfo)()
            cachedObject = current
        End If

        Return current
    End Function

    ''' <summary>
    ''' Invalidates the cache when a refresh is required and returns the cached defaults.
    ''' </summary>
    ''' <returns>Return the cached DefaultInfo object</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetObject() As DefaultInfo
        ' Calling InvalidateCache first means a stale copy is dropped before GetCachedObject looks
        ' at the field; a fresh copy is returned unchanged without a database trip.
        InvalidateCache()
        Return GetCachedObject()
    End Function

    ''' <summary>
    ''' Clears the shared copy only when one exists and CacheHelper says the "CreditorDefaults" data
    ''' changed after that copy's retrieval time. With nothing cached it does nothing, and the next
    ''' GetCachedObject call fetches.
    ''' </summary>
    Friend Shared Sub InvalidateCache(Optional Force As Boolean = False)
        Dim current As DefaultInfo = cachedObject
        If current IsNot Nothing Then
            If CacheHelper.RefreshRequired("CreditorDefaults", current._retrievedOn) Then
                cachedObject = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs through DataPortal.Fetch from GetCachedObject. Only the first row of the view is used;
    ''' an empty result throws instead of producing an object with default values.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch()
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' Produces the fixed query SELECT * FROM [cr].[DefaultsExpanded]; all columns are
                ' requested and then picked out by name below.
                cmd.CommandText = String.Format("SELECT * FROM {0}", "[cr].[DefaultsExpanded]")
                Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    If dr.Read Then
                        With dr
                            ' These holders are reused for every column. TryParse sets its result
                            ' to 0 or False when parsing fails, so a bad value never carries over
                            ' from the previous column; for example, text "abc" loads 0, not the
                            ' last parsed number.
                            Dim intHold As Int32
                            Dim boolHold As Boolean
                            ' Each value is read as a string and parsed, so the load depends on
                            ' the text form of the column. Int32.TryParse accepts only
                            ' whole-number text: "12" gives 12, while "12.5" gives 0.
                            Int32.TryParse(.GetString("TaxableTaxCodeId"), intHold)
                            LoadProperty(_TaxableTaxCodeProperty, intHold)
                            Int32.TryParse(.GetString("NonTaxableTaxCodeId"), intHold)
                            LoadProperty(_NonTaxableTaxCodeProperty, intHold)
                            Int32.TryParse(.GetString("ImportTaxCodeId"), intHold)
                            LoadProperty(_ImportTaxCodeProperty, intHold)
                            Int32.TryParse(.GetString("AnalysisCodeLevel"), intHold)
                            ' The parsed integer is converted to TransactionLevelMethod by
                            ' LoadPropertyConvert; a failed parse supplies 0, so the enum gets
                            ' whichever member has underlying value 0.
                            LoadPropertyConvert(Of TransactionLevelMethod, Int32)(_AnalysisCodeLevelProperty, intHold)
                            ' Boolean.TryParse accepts only the words True or False in any letter
                            ' case, with surrounding spaces allowed; text such as "1" or "0" fails
                            ' and loads False.
                            Boolean.TryParse(.GetString("ForceAnalysisCode"), boolHold)
                            LoadProperty(_ForceAnalysisCodeProperty, boolHold)
                            ' The licence check decides whether the four project settings come
                            ' from the row or fall back to fixed values, regardless of what the
                            ' row holds.
                            If LicenseRights.ModuleRights.HasProjectMaintenance Then
                                Int32.TryParse(.GetString("ProjectLevel"), intHold)
                                LoadPropertyConvert(Of TransactionLevelMethod, Int32)(_ProjectLevelProperty, intHold)
                                Boolean.TryParse(.GetString("ForceProject"), boolHold)
                                LoadProperty(_ForceProjectProperty, boolHold)
                                Int32.TryParse(.GetString("JournalProjectLevel"), intHold)
                                LoadPropertyConvert(Of TransactionLevelMethod, Int32)(_JournalProjectLevelProperty, intHold)
                                Boolean.TryParse(.GetString("ForceJournalProject"), boolHold)
                                LoadProperty(_ForceJournalProjectProperty, boolHold)
                            Else
                                ' Without project maintenance the project columns are never read,
                                ' so these fixed values switch project levels off and stop them
                                ' being forced.
                                LoadProperty(Of TransactionLevelMethod)(_ProjectLevelProperty, TransactionLevelMethod.None)
                                LoadProperty(Of Boolean)(_ForceProjectProperty, False)
                                LoadProperty(Of TransactionLevelMethod)(_JournalProjectLevelProperty, TransactionLevelMethod.None)
                                LoadProperty(Of Boolean)(_ForceJournalProjectProperty, False)
                            End If
                            ' The journal analysis settings sit outside the licence check and are
                            ' always read from the row.
                            Int32.TryParse(.GetString("JournalAnalysisCodeLevel"), intHold)
                            LoadPropertyConvert(Of TransactionLevelMethod, Int32)(_JournalAnalysisCodeLevelProperty, intHold)
                            Boolean.TryParse(.GetString("ForceJournalAnalysisCode"), boolHold)
                            LoadProperty(_ForceJournalAnalysisCodeProperty, boolHold)
                            Boolean.TryParse(.GetString("ShowAutoPostingScreen"), boolHold)
                            LoadProperty(_ShowAutoPostingScreenProperty, boolHold)
                            Int32.TryParse(.GetString("TradingTerm"), intHold)
                            LoadProperty(_TradingTermProperty, intHold)
                            ' Decimal.TryParse uses the current culture, so the separator in the
                            ' column text must match it; under a culture using a dot, "2.5" gives
                            ' 2.5, and a failed parse gives 0.
                            Dim decHold As Decimal
                            Decimal.TryParse(.GetString("PromptPaymentDiscount"), decHold)
                            LoadProperty(_PromptPaymentDiscountProperty, decHold)
                            ' Loaded exactly as the reader returns it, with no parse or default
                            ' substitution.
                            LoadProperty(_PromptPaymentTextProperty, .GetString("PromptPaymentText"))
                            Int32.TryParse(.GetString("WithholdingAmountWithheldMethod"), intHold)
                            ' Same integer-to-enum conversion as the transaction levels; a failed
                            ' parse again supplies 0.
                            LoadPropertyConvert(Of WithholdingAmountWithheldMethod, Int32)(_WithholdingAmountWithheldMethodProperty, intHold)
                            Decimal.TryParse(.GetString("WithholdingAmountWithheldRate"), decHold)
                            LoadProperty(_WithholdingAmountWithheldRateProperty, decHold)
                            ' The minimum and maximum thresholds are parsed separately, and
                            ' nothing here checks that the minimum is below the maximum.
                            Decimal.TryParse(.GetString("WithholdingAmountWithheldMinimumThreshold"), decHold)
                            LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, decHold)
                            Decimal.TryParse(.GetString("WithholdingAmountWithheldMaximumThreshold"), decHold)
                            LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, decHold)
                            Boolean.TryParse(.GetString("AutoCreateOrderFromRequisition"), boolHold)
                            LoadProperty(_AutoCreateOrderFromRequisitionProperty, boolHold)
                            Boolean.TryParse(.GetString("EnterOrderDetails"), boolHold)
                            LoadProperty(_EnterOrderDetailsProperty, boolHold)
                            Boolean.TryParse(.GetString("AutoAllocateOnSuggestOrder"), boolHold)
                            LoadProperty(_AutoAllocateOnSuggestOrderProperty, boolHold)
                            ' Runs a second query, SELECT COUNT(*) FROM [cr].[Supplier] WHERE
                            ' IsActive = 1, and stores whether the result exceeds 100000. A count
                            ' of exactly 100000 gives False; 100001 gives True.
                            LoadProperty(_SupplierLookupPerformanceStateEnabledProperty, ScalarCommand.Execute(Of Int32)(String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = 1", "[cr].[Supplier]", "IsActive")) > 100000)
                            ' Replaces the constructor's timestamp with the row's own
                            ' RetrieveDate, which is the value InvalidateCache later compares when
                            ' deciding whether to refetch.
                            _retrievedOn = .GetDateTime("RetrieveDate")
                        End With
                    Else
                        ' The exception leaves DataPortal.Fetch, so GetCachedObject stores nothing
                        ' and the shared field stays empty; the next call tries the fetch again.
                        Throw New DoesNotExistException(Me.GetType)
                    End If
                End Using
            End Using
        End Using
    End Sub
#End Region

End Class
End Namespace
