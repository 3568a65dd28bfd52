' Shared CSLA rule handlers read the property named by e.PropertyName by late binding. Each tests
' the value against cached lookup data, a database query, licence rights or other properties of
' the target. On failure a handler returns False with e.Description set, and sometimes e.Severity.
' Most lookup rules share one shape: unparsable text fails, 0 means nothing chosen and passes, and
' any other id must be valid and active in DetailInfoCache. A few handlers change the target, or
' set e.StopProcessing to skip later rules. Registration helpers wire the date-range rules, and
' nested args classes pass table and column names to the duplicate checks, which run
' DuplicateExistsCommand through the data portal.
Imports Csla
Imports Csla.Validation
Imports System.Reflection
Imports System.Linq.Expressions
Imports Csla.Core.FieldManager
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace Validation

''' <summary>
''' Common business rules.
''' </summary>
Public Class CommonRules

    ''' <summary>
    ''' The text property named by e must hold at least one character.
    ''' </summary>
    Public Shared Function StringRequired(target As Object, e As RuleArgs) As Boolean
        ' Convert.ToString turns a Nothing value into an empty string, so an unset property and an
        ' empty one both fail here. Text made only of spaces passes because nothing is trimmed,
        ' unlike in ValueRequired.
        If String.IsNullOrEmpty(Convert.ToString(Utilities.CallByName(target, e.PropertyName, CallType.Get))) Then
            e.Description = String.Format("{0} required", e.PropertyName.ToFriendlyName)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Decides presence by runtime type. Nothing fails, a boxed Integer fails only at 0, and a
    ''' String fails when it is empty after trimming. Every other type passes, so a Decimal 0, a
    ''' Long 0 or a Date counts as present. This method never sets e.Description, so a failure
    ''' carries whatever text the args already hold.
    ''' </summary>
    Public Shared Function ValueRequired(target As Object, e As RuleArgs) As Boolean
        Dim result As Boolean
        Dim fieldValue As Object = Utilities.CallByName(target, e.PropertyName, CallType.Get)

        If fieldValue Is Nothing Then
            result = False
        Else
            ' Only System.Int32 is compared with zero. Short and Long values skip both tests and
            ' reach the final branch, which accepts them.
            If TypeOf (fieldValue) Is Integer Then
                result = CType(fieldValue, Integer) <> 0
            Else
                Dim stringValue As String = TryCast(fieldValue, String)
                If stringValue IsNot Nothing Then
                    result = stringValue.Trim.Length <> 0
                Else
                    result = True
                End If
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns a warning if the folder is not on a computer network
    ''' </summary>
    ''' <param name="target">Item to check</param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DocumentFolderIsOnNetwork(target As Object, e As RuleArgs) As Boolean
        ' Uses the Visual Basic runtime CallByName rather than Utilities.CallByName. A value that
        ' is empty, or names no existing folder, is not examined further and passes, so this rule
        ' never reports a missing folder.
        Dim fieldValue As String = Convert.ToString(CallByName(target, e.PropertyName, CallType.Get))

        If IO.Directory.Exists(fieldValue) Then
            Dim rootName As String = IO.Directory.GetDirectoryRoot(fieldValue)
            ' GetDirectoryRoot gives a root such as C:\ for a local path, which matches
            ' DriveInfo.Name of that drive. A UNC path gives a root like \\server\share, which
            ' matches no drive entry, and a mapped drive of type Network is filtered out. In both
            ' cases localDrive stays Nothing and the rule passes.
            Dim localDrive As IO.DriveInfo = IO.DriveInfo.GetDrives.FirstOrDefault(Function(c) c.Name = rootName AndAlso c.DriveType <> IO.DriveType.Network)
            If localDrive IsNot Nothing Then
                e.Description = "This directory may not be accessible to all users."
                ' Warning severity flags the folder without blocking the save, since in CSLA only
                ' Error-severity broken rules count against IsValid.
                e.Severity = RuleSeverity.Warning
                Return False
            End If
        End If
        Return True

    End Function

#Region "Financial Periods"

    ''' <summary>
    ''' Transaction date within permitted date range and financial year range.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ValidTransactionDate(target As IProcessable, e As RuleArgs) As Boolean

        ' Processed records and the listed document kinds bypass the period lock-out check:
        ' periodic bills, sales orders, sales quotes, purchase orders, job estimates and
        ' manufacture orders. Everything else falls through to the Object overload, which asks the
        ' database.
        If target.IsProcessed OrElse TypeOf target Is Debtors.Transaction.PeriodicBill _
            OrElse TypeOf target Is Debtors.Transaction.SalesOrder _
            OrElse TypeOf target Is Debtors.Transaction.SalesQuote _
            OrElse TypeOf target Is Debtors.Transaction.SalesOrder _
            OrElse TypeOf target Is Creditors.Transaction.PurchaseOrder _
            OrElse TypeOf target Is JobCosting.Transaction.JobEstimate _
            OrElse TypeOf target Is Inventory.Transaction.ManufactureOrder Then Return True

        ' CObj makes overload resolution pick ValidTransactionDate(Object, RuleArgs). Passing
        ' target typed as IProcessable would bind to this same overload and recurse without end.
        Return ValidTransactionDate(CObj(target), e)

    End Function

    ''' <summary>
    ''' Transaction date within permitted date range and financial year range.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ValidTransactionDate(target As Object, e As RuleArgs) As Boolean

        ' The decision belongs to the database function gl.ProcessPeriodPermitted, which receives
        ' the current principal's user id and the property's raw value. This method only turns a
        ' False answer into an Error-severity broken rule, so the same date can be open for one
        ' user and locked for another.
        Dim args As New Dictionary(Of String, Object)
        args.Add("@UserId", Security.Principal.CurrentPrincipal.UserId)
        args.Add("@TransactionDate", Utilities.CallByName(target, e.PropertyName, CallType.Get))

        If Not ScalarCommand.Execute(Of Boolean)(
            "SELECT [gl].[ProcessPeriodPermitted](@UserId, @TransactionDate)", args
        ) Then
            e.Severity = RuleSeverity.Error
            e.Description = String.Format("{0} is locked out for processing for this user", e.PropertyName.ToFriendlyName)
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Transaction date within a processing year permitted by the turnover limits.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ValidTurnoverYear(target As IProcessable, e As RuleArgs) As Boolean

        ' Same exemptions as the IProcessable overload of ValidTransactionDate, except
        ' ManufactureOrder. It is not in this list, so manufacture orders are still checked
        ' against the turnover limits.
        If target.IsProcessed OrElse TypeOf target Is Debtors.Transaction.PeriodicBill _
            OrElse TypeOf target Is Debtors.Transaction.SalesOrder _
            OrElse TypeOf target Is Debtors.Transaction.SalesQuote _
            OrElse TypeOf target Is Debtors.Transaction.SalesOrder _
            OrElse TypeOf target Is Creditors.Transaction.PurchaseOrder _
            OrElse TypeOf target Is JobCosting.Transaction.JobEstimate Then Return True

        ' As in ValidTransactionDate, CObj routes the call to the Object overload instead of back
        ' into this one.
        Return ValidTurnoverYear(CObj(target), e)

    End Function

    ''' <summary>
    ''' Transaction date within a processing year permitted by the turnover limits.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ValidTurnoverYear(target As Object, e As RuleArgs) As Boolean

        ' When turnover limits are not in use, every date passes without touching the database.
        ' Otherwise gl.getProcessingYear maps the date to a processing year. The licensing
        ' turnover status then decides, through CanProcess, whether that year may still take
        ' transactions.
        If Licensing.Enquiry.TurnoverStatusInfo.UseTurnoverLimits Then
            Dim args As New Dictionary(Of String, Object)
            args.Add("@TransactionDate", Utilities.CallByName(target, e.PropertyName, CallType.Get))
            If Not Licensing.Enquiry.TurnoverStatusInfo.GetObject.CanProcess(
                ScalarCommand.Execute(Of Integer)("SELECT [gl].[getProcessingYear](@TransactionDate)", args)
            ) Then
                e.Severity = RuleSeverity.Error
                e.Description = String.Format("{0} is locked out due to turnover pack being exceeded", e.PropertyName.ToFriendlyName)
                Return False
            End If
        End If

        Return True

    End Function

#End Region

    Public Shared Function FileExists(target As Object, e As RuleArgs) As Boolean

        ' File.Exists answers False for several cases, so this single message covers them all: an
        ' empty or Nothing path, a missing file, a path naming a directory, and a file the process
        ' may not read. No severity is set, so the args keep their default.
        Dim fileName As String = Convert.ToString(CallByName(target, e.PropertyName, CallType.Get))

        If Not IO.File.Exists(fileName) Then
            e.Description = "The file does not exist or cannot be located with your security rights"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Works as a setter triggered by PeriodChoice rather than as a check, and always returns True.
    ''' Period ids are treated as consecutive numbers: with the system date in period 40,
    ''' CurrentPeriod sets 40, LastPeriod 39 and NextPeriod 41. Nothing confirms that 39 or 41
    ''' exist; ValidFinancialPeriod is the rule that tests an id against the lookup list.
    ''' CurrentYear and LastYear store the year-end period, because this target holds a single
    ''' period.
    ''' </summary>
    Public Shared Function FinancialPeriodAndDateChoiceChange(target As IFinancialPeriod, e As RuleArgs) As Boolean

        ' For any property name other than PeriodChoice the target is left untouched, so the
        ' handler has no effect when run for other properties.
        If e.PropertyName = "PeriodChoice" Then
            Dim periods As FinancialPeriodLookupInfoList = CalvefenReadOnlyListBase(Of FinancialPeriodLookupInfoList, FinancialPeriodLookupInfo).GetList()
            ' SystemDate is the application's working date from the user defaults manager, not the
            ' machine clock. A user working on a shifted system date therefore gets the periods of
            ' that date.
            Dim sysDate As Date = UserDefaultManager.GetManager.CM.SystemDate
            ' GetPeriodId maps the date to the id of the period containing it. Every choice except
            ' the two year choices is derived from this one id.
            Dim currentPeriodId As Integer = periods.GetPeriodId(sysDate)

            Select Case target.PeriodChoice
                Case Core.Enumerations.FinancialPeriodAndDateChoice.Custom
                    ' Don't change anything
                Case Core.Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod
                    target.Period = currentPeriodId
                Case Core.Enumerations.FinancialPeriodAndDateChoice.CurrentYear
                    target.Period = periods.GetYearEndPeriodId(sysDate)
                Case Core.Enumerations.FinancialPeriodAndDateChoice.LastPeriod
                    target.Period = currentPeriodId - 1
                Case Core.Enumerations.FinancialPeriodAndDateChoice.LastYear
                    ' AddYears(-1) moves the system date to the same day one year earlier. The
                    ' financial year containing that day supplies the year-end period, whichever
                    ' month that financial year starts in.
                    target.Period = periods.GetYearEndPeriodId(sysDate.AddYears(-1))
                Case Core.Enumerations.FinancialPeriodAndDateChoice.NextPeriod
                    target.Period = currentPeriodId + 1
            End Select

        End If

        Return True

    End Function

    ''' <summary>
    ''' Range version of the period-choice handler. Single-period choices set StartPeriod and
    ''' EndPeriod to the same id: current period 40 gives 40 to 40, and LastPeriod gives 39 to 39.
    ''' CurrentYear and LastYear span from the year's first period id to its last. Returns True in
    ''' every case, Custom included.
    ''' </summary>
    Public Shared Function FinancialPeriodAndDateChoiceChange(target As IFinancialPeriodRange, e As RuleArgs) As Boolean

        If e.PropertyName = "PeriodChoice" Then
            Dim periods As FinancialPeriodLookupInfoList = CalvefenReadOnlyListBase(Of FinancialPeriodLookupInfoList, FinancialPeriodLookupInfo).GetList()
            Dim sysDate As Date = UserDefaultManager.GetManager.CM.SystemDate
            Dim currentPeriodId As Integer = periods.GetPeriodId(sysDate)

            Select Case target.PeriodChoice
                Case Core.Enumerations.FinancialPeriodAndDateChoice.Custom
                    ' Don't change anything
                Case Core.Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod
                    target.StartPeriod = currentPeriodId
                    target.EndPeriod = currentPeriodId
                Case Core.Enumerations.FinancialPeriodAndDateChoice.CurrentYear
                    target.StartPeriod = periods.GetYearStartPeriodId(sysDate)
                    target.EndPeriod = periods.GetYearEndPeriodId(sysDate)
                Case Core.Enumerations.FinancialPeriodAndDateChoice.LastPeriod
                    target.StartPeriod = currentPeriodId - 1
                    target.EndPeriod = currentPeriodId - 1
                Case Core.Enumerations.FinancialPeriodAndDateChoice.LastYear
                    ' Both ends are looked up from the same shifted date, so the range covers one
                    ' whole financial year.
                    target.StartPeriod = periods.GetYearStartPeriodId(sysDate.AddYears(-1))
                    target.EndPeriod = periods.GetYearEndPeriodId(sysDate.AddYears(-1))
                Case Core.Enumerations.FinancialPeriodAndDateChoice.NextPeriod
                    target.StartPeriod = currentPeriodId + 1
                    target.EndPeriod = currentPeriodId + 1
            End Select

        End If

        Return True

    End Function

    ''' <summary>
    ''' Date version of the period-choice handler. GetPeriodStartDate and GetPeriodEndDate turn the
    ''' chosen periods into calendar dates, so CurrentYear runs from the first day of the year's
    ''' first period to the last day of its last period. The adjacent-period choices pass
    ''' currentPeriodId minus or plus one straight to those lookups.
    ''' </summary>
    Public Shared Function FinancialPeriodAndDateChoiceChange(target As IDateRange, e As RuleArgs) As Boolean

        If e.PropertyName = "PeriodChoice" Then
            Dim periods As FinancialPeriodLookupInfoList = CalvefenReadOnlyListBase(Of FinancialPeriodLookupInfoList, FinancialPeriodLookupInfo).GetList()
            Dim sysDate As Date = UserDefaultManager.GetManager.CM.SystemDate
            Dim currentPeriodId As Integer = periods.GetPeriodId(sysDate)

            Select Case target.PeriodChoice
                Case Core.Enumerations.FinancialPeriodAndDateChoice.Custom
                    ' Don't change anything
                Case Core.Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod
                    ' CurrentPeriod covers exactly the period containing the system date, from its
                    ' start date to its end date.
                    target.StartDate = periods.GetPeriodStartDate(currentPeriodId)
                    target.EndDate = periods.GetPeriodEndDate(currentPeriodId)
                Case Core.Enumerations.FinancialPeriodAndDateChoice.CurrentYear
                    target.StartDate = periods.GetPeriodStartDate(periods.GetYearStartPeriodId(sysDate))
                    target.EndDate = periods.GetPeriodEndDate(periods.GetYearEndPeriodId(sysDate))
                Case Core.Enumerations.FinancialPeriodAndDateChoice.LastPeriod
                    target.StartDate = periods.GetPeriodStartDate(currentPeriodId - 1)
                    target.EndDate = periods.GetPeriodEndDate(currentPeriodId - 1)
                Case Core.Enumerations.FinancialPeriodAndDateChoice.LastYear
                    target.StartDate = periods.GetPeriodStartDate(periods.GetYearStartPeriodId(sysDate.AddYears(-1)))
                    target.EndDate = periods.GetPeriodEndDate(periods.GetYearEndPeriodId(sysDate.AddYears(-1)))
                Case Core.Enumerations.FinancialPeriodAndDateChoice.NextPeriod
                    target.StartDate = periods.GetPeriodStartDate(currentPeriodId + 1)
                    target.EndDate = periods.GetPeriodEndDate(currentPeriodId + 1)
            End Select

        End If

        Return True

    End Function

    ''' <summary>
    ''' Runs only when validating the Period property; any other property name passes. The id must
    ''' match an entry of FinancialPeriodLookupInfoList. So 0, or an id produced by the LastPeriod
    ''' or NextPeriod arithmetic, fails unless such a period is listed.
    ''' </summary>
    Public Shared Function ValidFinancialPeriod(target As IFinancialPeriod, e As RuleArgs) As Boolean

        If e.PropertyName = "Period" AndAlso Not FinancialPeriodLookupInfoList.GetList.Any(Function(obj) obj.Id = target.Period) Then
            e.Description = "This financial period does not exist."
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Serves both StartPeriod and EndPeriod. The property name picks which end is tested, so each
    ''' end gets its own broken rule, and other property names pass.
    ''' </summary>
    Public Shared Function ValidFinancialPeriod(target As IFinancialPeriodRange, e As RuleArgs) As Boolean

        If e.PropertyName = "StartPeriod" OrElse e.PropertyName = "EndPeriod" Then
            Dim period As Integer = If(e.PropertyName = "StartPeriod", target.StartPeriod, target.EndPeriod)

            If Not FinancialPeriodLookupInfoList.GetList.Any(Function(obj) obj.Id = period) Then
                e.Description = "This financial period does not exist."
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Compares the ids numerically, relying on later periods having larger ids. Start equal to end
    ''' is a one-period range and passes, while start 42 with end 40 fails. The check runs for
    ''' whatever property the rule is registered on; it does not look at e.PropertyName.
    ''' </summary>
    Public Shared Function ValidFinancialPeriodRange(target As IFinancialPeriodRange, e As RuleArgs) As Boolean

        If target.EndPeriod < target.StartPeriod Then
            e.Description = "Invalid financial period range."
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' End date is greater than start date
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ValidFinancialDateRange(target As IDateRange, e As RuleArgs) As Boolean

        ' Equal dates pass. When start is after end, the message is worded for the property that
        ' triggered the rule. With the bidirectional dependency set up by the registration
        ' helpers, StartDate and EndDate each end up with their own message. A rule run for any
        ' other property returns True even if the dates are reversed.
        If target.StartDate > target.EndDate AndAlso e.PropertyName = "StartDate" Then
            e.Description = "This start date cannot be greater than the end date."
            Return False
        ElseIf target.StartDate > target.EndDate AndAlso e.PropertyName = "EndDate" Then
            e.Description = "This end date cannot be less than the start date."
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Adds the standard Financial Periods and Date Range validation rule to the ValidationRules.
    ''' </summary>
    ''' <param name="ValidationRules">ValidationRules for the entity.</param>
    ''' <param name="StartDateProperty">Property for StartDate</param>
    ''' <param name="EndDateProperty">Property for EndDate</param>
    ''' <param name="PeriodChoiceProperty">Property for PeriodChoice</param>
    ''' <remarks></remarks>
    Public Shared Sub AddFinancialDateRangeRules3(ValidationRules As ValidationRules, StartDateProperty As Csla.PropertyInfo(Of Date), EndDateProperty As Csla.PropertyInfo(Of Date), PeriodChoiceProperty As Csla.PropertyInfo(Of Core.Enumerations.FinancialPeriodAndDateChoice))

        ' Registers ValidFinancialDateRange on both dates. A PeriodChoice change reruns the rules
        ' of StartDate and EndDate, so dates written by a period choice are validated at once.
        ValidationRules.AddRule(Of IDateRange)(AddressOf CommonRules.ValidFinancialDateRange, StartDateProperty)
        ValidationRules.AddRule(Of IDateRange)(AddressOf CommonRules.ValidFinancialDateRange, EndDateProperty)
        ValidationRules.AddDependentProperty(PeriodChoiceProperty, StartDateProperty)
        ValidationRules.AddDependentProperty(PeriodChoiceProperty, EndDateProperty)
        ' The True argument makes the dependency run both ways. Editing either date rechecks the
        ' other, which clears or raises the broken rule on that side as well.
        ValidationRules.AddDependentProperty(StartDateProperty, EndDateProperty, True)

    End Sub

    ''' <summary>
    ''' Does the same registration as AddFinancialDateRangeRules3 and can also attach a handler to
    ''' PeriodChoice; passing Nothing gives exactly the AddFinancialDateRangeRules3 result. When T
    ''' is IDateRange, the IDateRange overload of FinancialPeriodAndDateChoiceChange has the shape
    ''' such a handler needs.
    ''' </summary>
    Public Shared Sub AddFinancialDateRangeRules(Of T)(ValidationRules As ValidationRules,
                                                       StartDateProperty As Csla.PropertyInfo(Of Date),
                                                       EndDateProperty As Csla.PropertyInfo(Of Date),
                                                       PeriodChoiceProperty As Csla.PropertyInfo(Of Core.Enumerations.FinancialPeriodAndDateChoice),
                                                       UpdatePeriodChoiceHandler As RuleHandler(Of T, RuleArgs))

        With ValidationRules
            .AddRule(Of IDateRange)(AddressOf CommonRules.ValidFinancialDateRange, StartDateProperty)
            .AddRule(Of IDateRange)(AddressOf CommonRules.ValidFinancialDateRange, EndDateProperty)
            .AddDependentProperty(PeriodChoiceProperty, StartDateProperty)
            .AddDependentProperty(PeriodChoiceProperty, EndDateProperty)
            .AddDependentProperty(StartDateProperty, EndDateProperty, True)

            If UpdatePeriodChoiceHandler IsNot Nothing Then
                ' Attached to PeriodChoice itself, so the handler runs when the choice changes.
                ' The dependencies registered above then recheck the dates it wrote.
                .AddRule(UpdatePeriodChoiceHandler, PeriodChoiceProperty)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Description and Error severity are set before any test, so they cover every False return.
    ''' Convert.ToDateTime turns Nothing into Date.MinValue, so an unset value fails through the
    ''' MinValue/MaxValue test without a query. Any other date passes only if a gl.Period row has
    ''' StartDate at or before it and EndDate at or after it, both ends inclusive.
    ''' </summary>
    Public Shared Function ValidPeriodDate(target As Object, e As RuleArgs) As Boolean

        Dim fieldValue As Date = Convert.ToDateTime(Utilities.CallByName(target, e.PropertyName, CallType.Get))
        e.Severity = RuleSeverity.Error
        e.Description = "Date should be in a defined period."
        If fieldValue = Date.MinValue OrElse fieldValue = Date.MaxValue Then
            Return False
        End If
        ' Table and column names are constants formatted into the text; only the date travels as
        ' the @Date parameter. On a True result the description set above is not shown.
        Return ScalarCommand.RecordExists(String.Format("SELECT {0} FROM {1} WHERE  {2} <= @Date AND {3} >= @Date", "PeriodId", "[gl].[Period]", "StartDate", "EndDate"), "@Date", fieldValue)

    End Function

    ''' <summary>
    ''' Information severity: returning False only shows the message beside the property. In CSLA an
    ''' Information-level broken rule does not make the object invalid, so unlicensed project
    ''' details are noted rather than blocking the save. The target itself is never read.
    ''' </summary>
    Public Shared Function ProjectsAreLicensed(target As Object, e As RuleArgs) As Boolean

        If Not Licensing.LicenseRights.ModuleRights.HasProjectMaintenance Then

            e.Description = "Projects are not licensed, so any details relating to projects will be ignored."
            e.Severity = RuleSeverity.Information
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Same informational pattern as ProjectsAreLicensed, driven by the inventory-ledger
    ''' maintenance right instead of the project right.
    ''' </summary>
    Public Shared Function InventoryMaintenanceIsLicensed(target As Object, e As RuleArgs) As Boolean

        If Not Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then

            e.Description = "Inventory maintenance is not licensed, so any details relating to inventory maintenance will be ignored."
            e.Severity = RuleSeverity.Information
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Same informational pattern, driven by the manufacturing right. A False result only adds an
    ''' Information message.
    ''' </summary>
    Public Shared Function ManufacturingIsLicensed(target As Object, e As RuleArgs) As Boolean

        If Not Licensing.LicenseRights.ModuleRights.HasManufacturing Then

            e.Description = "Manufacturing is not licensed, so any details relating to manufacturing will be ignored."
            e.Severity = RuleSeverity.Information
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' First of many lookup rules built the same way. The value is converted to text and parsed as
    ''' an integer: Nothing becomes empty text and, like any non-numeric text, fails as an invalid
    ''' argument. 0 means nothing chosen and passes; any other id is fetched from DetailInfoCache.
    ''' The description is written before the outcome is known and shows only when False is
    ''' returned. It reads "Invalid" when the cached object is not valid, otherwise "Inactive".
    ''' Example: id 7, valid but inactive for accounts, returns False with "Inactive" plus the
    ''' property name.
    ''' </summary>
    Public Shared Function ValidAccountAnalysisCode(target As Object, e As RuleArgs) As Boolean

        Dim analysisCodeParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), analysisCodeParsed) Then
            If analysisCodeParsed = 0 Then Return True

            Dim analysisCodeObject = DetailInfoCache.GetCache.GetObject(Of AnalysisCodeDetailInfo)(analysisCodeParsed)
            e.Description = String.Format("{0} {1}", If(Not analysisCodeObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            ' One analysis code carries separate active flags per area. This rule reads
            ' AccountActive; the customer, supplier and fixed-asset variants read CustomerActive,
            ' SupplierActive and FixedAssetsActive on the same cached object.
            Return analysisCodeObject.IsValid AndAlso analysisCodeObject.AccountActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Analysis-code check for customer records, with the same steps as ValidAccountAnalysisCode.
    ''' An id passes only while the code is valid and CustomerActive, so a code switched off for
    ''' customers fails here even if it is still active for accounts.
    ''' </summary>
    Public Shared Function ValidCustomerAnalysisCode(target As Object, e As RuleArgs) As Boolean

        Dim analysisCodeParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), analysisCodeParsed) Then
            If analysisCodeParsed = 0 Then Return True

            Dim analysisCodeObject = DetailInfoCache.GetCache.GetObject(Of AnalysisCodeDetailInfo)(analysisCodeParsed)
            e.Description = String.Format("{0} {1}", If(Not analysisCodeObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return analysisCodeObject.IsValid AndAlso analysisCodeObject.CustomerActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Supplier counterpart of the analysis-code checks. SupplierActive decides, so a code active
    ''' only for accounts or customers fails with "Inactive".
    ''' </summary>
    Public Shared Function ValidSupplierAnalysisCode(target As Object, e As RuleArgs) As Boolean

        Dim analysisCodeParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), analysisCodeParsed) Then
            If analysisCodeParsed = 0 Then Return True

            Dim analysisCodeObject = DetailInfoCache.GetCache.GetObject(Of AnalysisCodeDetailInfo)(analysisCodeParsed)
            e.Description = String.Format("{0} {1}", If(Not analysisCodeObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return analysisCodeObject.IsValid AndAlso analysisCodeObject.SupplierActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Fixed-asset counterpart of the analysis-code checks. The deciding flag is FixedAssetsActive;
    ''' the parse, zero and invalid handling match the other analysis-code rules.
    ''' </summary>
    Public Shared Function ValidFixedAssetAnalysisCode(target As Object, e As RuleArgs) As Boolean

        Dim analysisCodeParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), analysisCodeParsed) Then
            If analysisCodeParsed = 0 Then Return True

            Dim analysisCodeObject = DetailInfoCache.GetCache.GetObject(Of AnalysisCodeDetailInfo)(analysisCodeParsed)
            e.Description = String.Format("{0} {1}", If(Not analysisCodeObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return analysisCodeObject.IsValid AndAlso analysisCodeObject.FixedAssetsActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Int32 is the same type as Integer, so parsing behaves as in the other lookup rules. A tax
    ''' code has one Active flag for every area, so there are no per-ledger variants.
    ''' </summary>
    Public Shared Function ValidTaxCode(target As Object, e As RuleArgs) As Boolean

        Dim taxCodeParsed As Int32
        If Int32.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), taxCodeParsed) Then
            If taxCodeParsed = 0 Then Return True

            Dim taxCodeObject = DetailInfoCache.GetCache.GetObject(Of TaxCodeDetailInfo)(taxCodeParsed)
            e.Description = String.Format("{0} {1}", If(Not taxCodeObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return taxCodeObject.IsValid AndAlso taxCodeObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Retention policies come from the job-costing detail cache and use a single Active flag. 0
    ''' means no retention policy and passes.
    ''' </summary>
    Public Shared Function ValidRetentionPolicy(target As Object, e As RuleArgs) As Boolean

        Dim retentionPolicyParsed As Int32
        If Int32.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), retentionPolicyParsed) Then
            If retentionPolicyParsed = 0 Then Return True

            Dim retentionPolicyObject = DetailInfoCache.GetCache.GetObject(Of JobCosting.RetentionPolicyDetailInfo)(retentionPolicyParsed)
            e.Description = String.Format("{0} {1}", If(Not retentionPolicyObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return retentionPolicyObject.IsValid AndAlso retentionPolicyObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function


    ''' <summary>
    ''' Currency lookup with a single Active flag. An unparsable value fails as an invalid argument,
    ''' 0 passes, and any other id must be valid and active.
    ''' </summary>
    Public Shared Function ValidCurrency(target As Object, e As RuleArgs) As Boolean

        Dim currencyParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), currencyParsed) Then
            If currencyParsed = 0 Then Return True

            Dim currencyObject = DetailInfoCache.GetCache.GetObject(Of CurrencyDetailInfo)(currencyParsed)
            e.Description = String.Format("{0} {1}", If(Not currencyObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return currencyObject.IsValid AndAlso currencyObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Trading terms have separate customer and supplier flags. This rule accepts a term only while
    ''' it is valid and CustomersActive; ValidSupplierTradingTerm reads SuppliersActive on the same
    ''' object.
    ''' </summary>
    Public Shared Function ValidCustomerTradingTerm(target As Object, e As RuleArgs) As Boolean

        Dim tradingTermParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), tradingTermParsed) Then
            If tradingTermParsed = 0 Then Return True

            Dim tradingTermObject = DetailInfoCache.GetCache.GetObject(Of TradingTermDetailInfo)(tradingTermParsed)
            e.Description = String.Format("{0} {1}", If(Not tradingTermObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return tradingTermObject.IsValid AndAlso tradingTermObject.CustomersActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Supplier side of the trading-term check. SuppliersActive decides, so a term active only for
    ''' customers fails here with "Inactive".
    ''' </summary>
    Public Shared Function ValidSupplierTradingTerm(target As Object, e As RuleArgs) As Boolean

        Dim tradingTermParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), tradingTermParsed) Then
            If tradingTermParsed = 0 Then Return True

            Dim tradingTermObject = DetailInfoCache.GetCache.GetObject(Of TradingTermDetailInfo)(tradingTermParsed)
            e.Description = String.Format("{0} {1}", If(Not tradingTermObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return tradingTermObject.IsValid AndAlso tradingTermObject.SuppliersActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sort codes share one SortCodeDetailInfo with a flag per area. This rule and the five
    ''' sort-code rules after it differ only in the flag they read: GeneralLedgerActive here, then
    ''' CustomerActive, JobActive, ProductActive, ServiceActive and SupplierActive.
    ''' </summary>
    Public Shared Function ValidGeneralLedgerSortCode(target As Object, e As RuleArgs) As Boolean

        Dim sortCodeParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), sortCodeParsed) Then
            If sortCodeParsed = 0 Then Return True

            Dim sortCodeObject = DetailInfoCache.GetCache.GetObject(Of SortCodeDetailInfo)(sortCodeParsed)
            e.Description = String.Format("{0} {1}", If(Not sortCodeObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return sortCodeObject.IsValid AndAlso sortCodeObject.GeneralLedgerActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Customer sort code: valid and CustomerActive, with 0 passing as no sort code chosen.
    ''' </summary>
    Public Shared Function ValidCustomerSortCode(target As Object, e As RuleArgs) As Boolean

        Dim sortCodeParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), sortCodeParsed) Then
            If sortCodeParsed = 0 Then Return True

            Dim sortCodeObject = DetailInfoCache.GetCache.GetObject(Of SortCodeDetailInfo)(sortCodeParsed)
            e.Description = String.Format("{0} {1}", If(Not sortCodeObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return sortCodeObject.IsValid AndAlso sortCodeObject.CustomerActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Job sort code: valid and JobActive. A code active only for customers or products fails here
    ''' as Inactive.
    ''' </summary>
    Public Shared Function ValidJobSortCode(target As Object, e As RuleArgs) As Boolean

        Dim sortCodeParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), sortCodeParsed) Then
            If sortCodeParsed = 0 Then Return True

            Dim sortCodeObject = DetailInfoCache.GetCache.GetObject(Of SortCodeDetailInfo)(sortCodeParsed)
            e.Description = String.Format("{0} {1}", If(Not sortCodeObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return sortCodeObject.IsValid AndAlso sortCodeObject.JobActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Product sort code: valid and ProductActive on the shared sort-code object.
    ''' </summary>
    Public Shared Function ValidProductSortCode(target As Object, e As RuleArgs) As Boolean

        Dim sortCodeParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), sortCodeParsed) Then
            If sortCodeParsed = 0 Then Return True

            Dim sortCodeObject = DetailInfoCache.GetCache.GetObject(Of SortCodeDetailInfo)(sortCodeParsed)
            e.Description = String.Format("{0} {1}", If(Not sortCodeObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return sortCodeObject.IsValid AndAlso sortCodeObject.ProductActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Service sort code: valid and ServiceActive on the shared sort-code object.
    ''' </summary>
    Public Shared Function ValidServiceSortCode(target As Object, e As RuleArgs) As Boolean

        Dim sortCodeParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), sortCodeParsed) Then
            If sortCodeParsed = 0 Then Return True

            Dim sortCodeObject = DetailInfoCache.GetCache.GetObject(Of SortCodeDetailInfo)(sortCodeParsed)
            e.Description = String.Format("{0} {1}", If(Not sortCodeObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return sortCodeObject.IsValid AndAlso sortCodeObject.ServiceActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Supplier sort code: valid and SupplierActive, with the same parse and zero handling as the
    ''' other sort-code rules.
    ''' </summary>
    Public Shared Function ValidSupplierSortCode(target As Object, e As RuleArgs) As Boolean

        Dim sortCodeParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), sortCodeParsed) Then
            If sortCodeParsed = 0 Then Return True

            Dim sortCodeObject = DetailInfoCache.GetCache.GetObject(Of SortCodeDetailInfo)(sortCodeParsed)
            e.Description = String.Format("{0} {1}", If(Not sortCodeObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return sortCodeObject.IsValid AndAlso sortCodeObject.SupplierActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Schedules use one Active flag. As in the other lookup rules, the description names the
    ''' property through ToFriendlyName.
    ''' </summary>
    Public Shared Function ValidSchedule(target As Object, e As RuleArgs) As Boolean

        Dim scheduleParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), scheduleParsed) Then
            If scheduleParsed = 0 Then Return True

            Dim scheduleObject = DetailInfoCache.GetCache.GetObject(Of ScheduleDetailInfo)(scheduleParsed)
            e.Description = String.Format("{0} {1}", If(Not scheduleObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return scheduleObject.IsValid AndAlso scheduleObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' PriorityDetailInfo is shared by jobs, activities, case files and service. This rule reads
    ''' JobActive; ValidActivityPriority, ValidCaseFilePriority and ValidServicePriority read the
    ''' other flags of the same object.
    ''' </summary>
    Public Shared Function ValidJobPriority(target As Object, e As RuleArgs) As Boolean

        Dim priorityParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), priorityParsed) Then
            If priorityParsed = 0 Then Return True

            Dim priorityObject = DetailInfoCache.GetCache.GetObject(Of PriorityDetailInfo)(priorityParsed)
            e.Description = String.Format("{0} {1}", If(Not priorityObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return priorityObject.IsValid AndAlso priorityObject.JobActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Contract lookup with a single Active flag; 0 passes as no contract chosen.
    ''' </summary>
    Public Shared Function ValidContract(target As Object, e As RuleArgs) As Boolean

        Dim contractParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), contractParsed) Then
            If contractParsed = 0 Then Return True

            Dim contractObject = DetailInfoCache.GetCache.GetObject(Of ContractDetailInfo)(contractParsed)
            e.Description = String.Format("{0} {1}", If(Not contractObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return contractObject.IsValid AndAlso contractObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Never breaks a rule. Once the target is processed it sets StopProcessing, which in CSLA
    ''' skips the rules due to run after this one for the same property. It therefore has to run
    ''' ahead of the rules it silences. The Friend overload taking ITransaction also honours
    ''' AllowWriteAfterProcess.
    ''' </summary>
    Private Shared Function PreventValidationRulesWhenProcessed(target As IProcessable, e As RuleArgs) As Boolean

        If target.IsProcessed Then e.StopProcessing = True

        Return True

    End Function

    ''' <summary>
    ''' Only run the supplied RuleHandler if the property supplied is marked as dirty.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IgnoreRulesWhenNotDirty(target As Object, e As RuleArgs) As Boolean

        ' Needs a CSLA business object. IsNew is read by late binding and the protected
        ' FieldManager property by reflection over non-public instance members, so a target
        ' lacking either throws. New objects always continue. For saved objects the rules after
        ' this one are skipped unless the field behind e.PropertyName is dirty.
        Dim isNew As Boolean = CallByName(target, "IsNew", CallType.Get)
        Dim fieldManager As FieldDataManager = target.GetType.GetProperty("FieldManager", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target)
        ' The registered property is found by name, ignoring case. First throws if none matches,
        ' so this works only for properties registered with the field manager. Setting
        ' StopProcessing affects only the rules that follow for this property.
        If Not isNew AndAlso Not fieldManager.IsFieldDirty(fieldManager.GetRegisteredProperties.First(Function(prop) prop.Name.Equals(e.PropertyName, StringComparison.CurrentCultureIgnoreCase))) Then e.StopProcessing = True

        Return True

    End Function

    ''' <summary>
    ''' User lookup from the admin detail cache. A user must be both valid and Active, and 0 means
    ''' no user chosen.
    ''' </summary>
    Public Shared Function ValidUser(target As Object, e As RuleArgs) As Boolean

        Dim userParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), userParsed) Then
            If userParsed = 0 Then Return True

            Dim userObject = DetailInfoCache.GetCache.GetObject(Of Admin.UserDetailInfo)(userParsed)
            e.Description = String.Format("{0} {1}", If(Not userObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return userObject.IsValid AndAlso userObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Roles are checked for validity only; no active flag is read. A valid role returns True, so
    ''' the "Inactive" text never accompanies a False result.
    ''' </summary>
    Public Shared Function ValidRole(target As Object, e As RuleArgs) As Boolean

        Dim roleParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), roleParsed) Then
            If roleParsed = 0 Then Return True

            Dim roleObject = DetailInfoCache.GetCache.GetObject(Of Admin.RoleDetailInfo)(roleParsed)
            e.Description = String.Format("{0} {1}", If(Not roleObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return roleObject.IsValid
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads IsProfitAndLoss for the account as a nullable Boolean and warns when it is True. If
    ''' the query yields no value, VB treats the Nothing condition as not true and the rule passes.
    ''' </summary>
    Public Shared Function BalanceSheetAccountWarning(target As Object, e As RuleArgs) As Boolean

        Dim args As New Dictionary(Of String, Object)
        args.Add("@AccountId", Utilities.CallByName(target, e.PropertyName, CallType.Get))
        If ScalarCommand.Execute(Of Boolean?)(String.Format("SELECT {0} 
                               FROM {1} 
                               WHERE {2} = {3}", "IsProfitAndLoss", "[gl].[AccountExpanded]", "AccountId", "@AccountId"), args
                                                  ) Then
            e.Severity = RuleSeverity.Warning
            e.Description = String.Format("{0} should be a balance sheet account", e.PropertyFriendlyName.ToFriendlyName)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Mirror of BalanceSheetAccountWarning: the flag is read as a plain Boolean, and False raises
    ''' the warning. Both rules use Warning severity, so a mismatch is reported without blocking the
    ''' save.
    ''' </summary>
    Public Shared Function ProfitAndLossAccountWarning(target As Object, e As RuleArgs) As Boolean

        Dim args As New Dictionary(Of String, Object)
        args.Add("@AccountId", Utilities.CallByName(target, e.PropertyName, CallType.Get))
        If Not ScalarCommand.Execute(Of Boolean)(String.Format("SELECT {0} 
                               FROM {1} 
                               WHERE {2} = {3}", "IsProfitAndLoss", "[gl].[AccountExpanded]", "AccountId", "@AccountId"), args
                                                  ) Then
            e.Severity = RuleSeverity.Warning
            e.Description = String.Format("{0} should be a profit and loss account", e.PropertyFriendlyName.ToFriendlyName)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' The licence check comes before the zero shortcut. Without project maintenance, any positive
    ''' id fails with the licensing message, while 0 passes whether licensed or not. With the
    ''' licence, an id must be a valid, active project. The message here is built from
    ''' e.PropertyFriendlyName rather than the property name.
    ''' </summary>
    Public Shared Function ValidProject(target As Object, e As RuleArgs) As Boolean

        Dim projectParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), projectParsed) Then

            If Not Licensing.LicenseRights.ModuleRights.HasProjectMaintenance AndAlso projectParsed > 0 Then
                e.Description = "Cannot have a job flagged with a project when you are not licensed to use projects"
                Return False
            End If

            If projectParsed = 0 Then Return True

            Dim projectObject = DetailInfoCache.GetCache.GetObject(Of ProjectDetailInfo)(projectParsed)
            e.Description = String.Format("{0} {1}", If(Not projectObject?.IsValid, "Invalid", "Inactive"), e.PropertyFriendlyName.ToFriendlyName)
            Return projectObject.IsValid AndAlso projectObject.Active

        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Adapter for rules registered with plain RuleArgs. It builds a ValidGeneralLedgerAccountArgs
    ''' for the same property with RequireAllowAutomaticPostings set and copies only the description
    ''' back. RequireAccount stays False, so an account of 0 passes, and the inner args' severity is
    ''' not carried over.
    ''' </summary>
    Public Shared Function ValidGeneralLedgerAutomaticPostingAccount(target As Object, e As RuleArgs) As Boolean

        Dim rule As New ValidGeneralLedgerAccountArgs(e.PropertyName) With {
            .RequireAllowAutomaticPostings = True
        }

        If Not ValidGeneralLedgerAccount(target, rule) Then
            e.Description = rule.Description
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Tests run in a fixed order and the first failure wins: unparsable value, missing or inactive
    ''' account, then the auto-posting, sales, purchases, jobs, service and journal permissions,
    ''' then the two account-type requirements. With RequireAllowSales and RequireAllowJobs both
    ''' set, an account allowing neither reports only the sales message. Setting both account-type
    ''' requirements makes every valid, active account fail one of them.
    ''' </summary>
    Public Shared Function ValidGeneralLedgerAccount(target As Object, e As ValidGeneralLedgerAccountArgs) As Boolean

        Dim accountParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), accountParsed) Then
            ' With RequireAccount set, 0 is not let through. It goes to the cache lookup like any
            ' other id, so it passes only if the cache holds a valid, active account under 0.
            If accountParsed = 0 AndAlso Not e.RequireAccount Then Return True

            Dim accountObject = DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(accountParsed)
            ' This generic text is the message for the invalid and inactive cases. Each later
            ' failing branch replaces it with a specific one.
            e.Description = String.Format("{0} {1}", If(Not accountObject?.IsValid, "Invalid", "Inactive"), e.PropertyFriendlyName.ToFriendlyName)
            If Not accountObject.IsValid OrElse Not accountObject.IsActive Then
                Return False
            ElseIf e.RequireAllowAutomaticPostings AndAlso Not accountObject.AllowAutoPosting Then
                e.Description = String.Format("The account selected for {0} cannot be used for automatic postings.", e.PropertyFriendlyName.ToFriendlyName)
                Return False
            ElseIf e.RequireAllowSales AndAlso Not accountObject.AllowSales Then
                e.Description = String.Format("The account selected for {0} cannot be used for sales transactions.", e.PropertyFriendlyName.ToFriendlyName)
                Return False
            ElseIf e.RequireAllowPurchases AndAlso Not accountObject.AllowPurchases Then
                e.Description = String.Format("The account selected for {0} cannot be used for purchase transactions.", e.PropertyFriendlyName.ToFriendlyName)
                Return False
            ElseIf e.RequireAllowJobs AndAlso Not accountObject.AllowJobs Then
                e.Description = String.Format("The account selected for {0} cannot be used for job transactions.", e.PropertyFriendlyName.ToFriendlyName)
                Return False
            ElseIf e.RequireAllowService AndAlso Not accountObject.AllowService Then
                e.Description = String.Format("The account selected for {0} cannot be used for service transactions.", e.PropertyFriendlyName.ToFriendlyName)
                Return False
            ElseIf e.RequireAllowJournals AndAlso Not accountObject.AllowJournal Then
                e.Description = String.Format("The account selected for {0} cannot be used for journals.", e.PropertyFriendlyName.ToFriendlyName)
                Return False
            ElseIf e.RequireBalanceSheetAccount AndAlso accountObject.AccountType.IsProfitAndLossAccount Then
                e.Description = String.Format("{0} must be a balance sheet account", e.PropertyFriendlyName.ToFriendlyName)
                Return False
            ElseIf e.RequireProfitAndLossAccount AndAlso Not accountObject.AccountType.IsProfitAndLossAccount Then
                e.Description = String.Format("{0} must be a profit and loss account", e.PropertyFriendlyName.ToFriendlyName)
                Return False
            End If
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Counts contacts flagged IsPrimary in the list held by the property. Zero or one passes and
    ''' two or more fail, so a list with no primary contact is accepted. The CType needs ContactList
    ''' to implement IQueryable(Of Contact); otherwise the cast throws.
    ''' </summary>
    Public Shared Function CountPrimaryContacts(target As Object, e As RuleArgs) As Boolean

        Dim contacts As ContactList = Utilities.CallByName(target, e.PropertyName, CallType.Get)

        If CType(contacts, IQueryable(Of Contact)).Where(Function(c) c.IsPrimary = True).Count > 1 Then
            e.Description = "Cannot have more than 1 primary contact"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' The warning needs all three conditions: a tax status other than Import, no tax number, and a
    ''' database country equal to the AUS code. Warning severity lets the supplier be saved. With
    ''' any other database country the rule always passes.
    ''' </summary>
    Public Shared Function NoABNWarning(target As ISupplierRules, e As RuleArgs) As Boolean

        If target.TaxStatus <> Enumerations.SupplierTaxStatus.Import AndAlso String.IsNullOrEmpty(target.TaxNumber) _
       AndAlso UserDefaultManager.GetManager.CM.DatabaseCountry = Primitive.CountryInfo.AUS.Code Then
            e.Severity = RuleSeverity.Warning
            e.Description = "The ATO requires that you deduct 49% from all payments to this supplier until an ABN is provided"
            Return False
        End If

        Return True
    End Function

#Region "Supplier Group Rules"

    ''' <summary>
    ''' Group existence and the active requirement fail first, with the args' existing severity. For
    ''' a saved supplier (Id above 0), the group stored in cr.Supplier is compared with the
    ''' selection, and an unchanged group ends the check. A change is refused when the currency
    ''' differs and transactions exist, or when a branch or the head office uses another currency.
    ''' If outstanding transactions exist, differing control accounts only produce a warning.
    ''' </summary>
    Public Shared Function ValidSupplierGroup(target As ISupplierRules, e As RuleArgs) As Boolean

        If Not target.GroupDetails.IsValid Then
            e.Description = "Supplier group does not exist"
            Return False
        End If

        ' An inactive supplier may sit in an inactive group; only an active supplier needs an
        ' active group.
        If target.IsActive AndAlso Not target.GroupDetails.Active Then
            e.Description = "Supplier group must be active"
            Return False
        End If

        If target.Id > 0 Then

            Dim groupQuery As String = String.Format("SELECT {0} FROM {1} WHERE {2} = @SupplierId", "GroupId", "[cr].[Supplier]", "SupplierId")
            Dim args As New Dictionary(Of String, Object)
            args.Add("@SupplierId", target.Id)
            Dim currentGroupId As Integer = ScalarCommand.Execute(Of Integer)(groupQuery, args)
            ' Example: stored group 5 and selected group 5 return True here, before any
            ' transaction or currency query.
            If currentGroupId = 0 OrElse target.GroupDetails.Id = currentGroupId Then Return True 'New, or no change

            ' AndAlso runs the transaction lookup first, so both group objects are fetched only
            ' for suppliers with transactions. The currencies compared come from
            ' SupplierGroupDetailInfo loaded by id, for both the stored and the selected group.
            If HasTransactionsRule.TransactionsExist(GetType(Supplier), target.Id) AndAlso
                SupplierGroupDetailInfo.GetObject(currentGroupId).Currency.Id <> SupplierGroupDetailInfo.GetObject(target.GroupDetails.Id).Currency.Id Then

                e.Description = "Cannot change to selected group as it uses a different currency and transactions exist for this supplier."
                e.Severity = RuleSeverity.Error
                Return False
            End If

            ' The placeholders expand to a count of suppliers joined to their groups whose group
            ' currency differs from the selected group's. A supplier is included when its
            ' HeadOfficeId is this supplier (a branch) or its SupplierId is this supplier's head
            ' office. Unlike ValidCustomerGroup, this runs on every group change, whether or not
            ' the currency changes. One branch in a group of another currency gives a count of 1
            ' and an error.
            Dim query As String = String.Format("SELECT COUNT(*) 
                                            FROM {0} S
                                           INNER JOIN {1} SG 
                                              ON S.{2} = SG.{3} 
                                           WHERE ({4} = @SupplierId 
                                                  OR {5} = @HeadOfficeId) 
                                             AND {6} <> @CurrencyId", "[cr].[Supplier]", "[cr].[SupplierGroup]", "GroupId", "SupplierGroupId", "HeadOfficeId", "SupplierId", "CurrencyId")
            Dim args2 As New Dictionary(Of String, Object)
            args2.Add("@SupplierId", target.Id)
            args2.Add("@CurrencyId", SupplierGroupDetailInfo.GetObject(target.GroupDetails.Id).Currency.Id)
            args2.Add("@HeadOfficeId", target.HeadOffice)

            If ScalarCommand.Execute(Of Integer)(query, args2) <> 0 Then
                e.Description = "Cannot change to selected group as it uses a different currency than one of it's branches or head-office"
                e.Severity = RuleSeverity.Error
                Return False
            End If

            'Does this entity have transactions? If so warn if Supplier Group doesn't have the same account
            If currentGroupId > 0 AndAlso HasTransactionsRule.OutstandingTransactionsExist(GetType(Creditors.Supplier), target.Id) Then

                ' Each control account of the stored group is compared by id with the same account
                ' of the selected group. Every difference appends vbCrLf and the account name and
                ' sets diffAccount, so the warning lists every differing account. For example,
                ' creditors and withholding control differing adds two lines.
                Dim currentGroup = SupplierGroupDetailInfo.GetObject(currentGroupId)
                Dim description As String = "Changing groups will require adjusting Journals from account"
                Dim diffAccount As Boolean = False
                If Not currentGroup.CreditorsControl.Id.Equals(target.GroupDetails.CreditorsControl.Id) Then description = String.Format("{0} {1} {2}", description, vbCrLf, "Creditors Control") : diffAccount = True
                If Not currentGroup.DiscountsControl.Id.Equals(target.GroupDetails.DiscountsControl.Id) Then description = String.Format("{0} {1} {2}", description, vbCrLf, "Discounts Control") : diffAccount = True
                If Not currentGroup.TaxOnInvoiceControl.Id.Equals(target.GroupDetails.TaxOnInvoiceControl.Id) Then description = String.Format("{0} {1} {2}", description, vbCrLf, "Tax on Invoice Control") : diffAccount = True
                If Not currentGroup.VoluntaryControl.Id.Equals(target.GroupDetails.VoluntaryControl.Id) Then description = String.Format("{0} {1} {2}", description, vbCrLf, "Voluntary Control") : diffAccount = True
                If Not currentGroup.WithHoldingControl.Id.Equals(target.GroupDetails.WithHoldingControl.Id) Then description = String.Format("{0} {1} {2}", description, vbCrLf, "Withholding Control") : diffAccount = True

                If diffAccount Then
                    e.Description = description
                    ' Warning rather than Error: the group change is allowed, while the message
                    ' lists the accounts whose journals need adjusting.
                    e.Severity = RuleSeverity.Warning
                    Return False
                End If

            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Supplier lookup from the detail cache: 0 passes, and any other id must be valid and Active.
    ''' </summary>
    Public Shared Function ValidSupplier(target As Object, e As RuleArgs) As Boolean

        Dim supplierParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), supplierParsed) Then
            If supplierParsed = 0 Then Return True

            Dim supplierObject = DetailInfoCache.GetCache.GetObject(Of SupplierDetailInfo)(supplierParsed)
            e.Description = String.Format("{0} {1}", If(Not supplierObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return supplierObject.IsValid AndAlso supplierObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function


    ''' <summary>
    ''' Virtual locations are refused as well as invalid or inactive ones. The text names Location
    ''' directly, and a virtual location is reported as "Invalid Location" rather than "Inactive".
    ''' </summary>
    Public Shared Function ValidLocation(target As Object, e As RuleArgs) As Boolean

        Dim locationParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), locationParsed) Then
            If locationParsed = 0 Then Return True

            Dim locationObject = DetailInfoCache.GetCache.GetObject(Of Inventory.LocationDetailInfo)(locationParsed)
            e.Description = String.Format("{0} Location", If(Not locationObject.IsValid OrElse locationObject.VirtualLocation, "Invalid", "Inactive"))
            Return locationObject.IsValid AndAlso locationObject.Active AndAlso Not locationObject.VirtualLocation
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Blank values pass, so the field is optional; otherwise the trimmed text must fit the format
    ''' for the database country. AUS and PNG codes need three digits, a hyphen and three digits,
    ''' such as 123-456. NZL needs two digits, a hyphen and four digits, such as 12-3456. Every
    ''' other country accepts any run of digits and hyphens, such as 12345 or a lone hyphen.
    ''' </summary>
    Public Shared Function CheckBSB(target As Object, e As RuleArgs) As Boolean

        ' Checked first because CallByName needs an instance to read the property from.
        If target Is Nothing Then
            Return True
        End If

        Dim bsb As String = Convert.ToString(CallByName(target, e.PropertyName, CallType.Get))

        If bsb Is Nothing OrElse bsb.Trim().Length = 0 Then
            Return True
        End If

        ' Trimming before matching lets " 123-456 " pass the anchored patterns, which would
        ' otherwise fail on the spaces.
        bsb = bsb.Trim()

        If UserDefaultManager.GetManager.CM.DatabaseCountry = Primitive.CountryInfo.AUS.Code OrElse UserDefaultManager.GetManager.CM.DatabaseCountry = Primitive.CountryInfo.PNG.Code Then
            e.Description = String.Format("{0} should be formatted as ###-###.", e.PropertyName.ToFriendlyName.ToFriendlyName)
            Return Text.RegularExpressions.Regex.IsMatch(bsb, "^\d{3}-\d{3}$")
        ElseIf UserDefaultManager.GetManager.CM.DatabaseCountry = Primitive.CountryInfo.NZL.Code Then
            e.Description = String.Format("{0} should be formatted as ##-####.", e.PropertyName.ToFriendlyName.ToFriendlyName)
            Return Text.RegularExpressions.Regex.IsMatch(bsb, "^\d{2}-\d{4}$")
        Else
            e.Description = "This field may only contain numbers separated by a hyphen"
            Return Text.RegularExpressions.Regex.IsMatch(bsb, "^[\d-]+$")
        End If

    End Function

    ''' <summary>
    ''' Validates the supplier tax file number. Only validates if the value is provided
    ''' </summary>
    ''' <param name="target">Item to check</param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckTaxNumber(target As ISupplierRules, e As RuleArgs) As Boolean

        ' Import suppliers and suppliers with no tax number are not checked. Otherwise
        ' CountryRules.ValidTaxFileNumber decides, and its result is returned unchanged.
        If Not target.TaxStatus = Enumerations.SupplierTaxStatus.Import AndAlso Not String.IsNullOrEmpty(target.TaxNumber) Then
            Return CountryRules.ValidTaxFileNumber(target, e)
        End If

        Return True

    End Function

#End Region

#Region "Sales Order and Quote Rules"

    ''' <summary>
    ''' Determines if we prevent all rules when the transaction is processed.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function PreventValidationRulesWhenProcessed(target As ITransaction, e As RuleArgs) As Boolean

        ' Stops the remaining rules for the property once the transaction is processed, unless
        ' AllowWriteAfterProcess still permits edits. It never reports a broken rule itself. The
        ' CType means every ITransaction passed in must also implement IProcessable, or the cast
        ' throws.
        If CType(target, IProcessable).IsProcessed AndAlso
            Not target.AllowWriteAfterProcess Then
            e.StopProcessing = True
        End If

        Return True

    End Function

#End Region

#Region "Address Validation Rules"

    ''' <summary>
    ''' Fails if a Street is provided, but no Country.
    ''' Called from AddressBase.CheckCountry if the state of the object is Active.
    ''' </summary>
    ''' <param name="target">Item to check</param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CountryRequired(target As IAddress, e As RuleArgs) As Boolean
        ' Only a filled street with an empty country fails. An address without a street passes
        ' whatever the country, and StreetRequired covers the reverse case. The message names the
        ' property the rule is registered on.
        If Not String.IsNullOrEmpty(target.Street) AndAlso String.IsNullOrEmpty(target.Country) Then
            e.Description = String.Format("{0} requires a value", e.PropertyName.ToFriendlyName)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sets the default country if a Street is provided, but no Country.
    ''' </summary>
    ''' <param name="target">Item to check</param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SetDefaultCountry(target As IAddress, e As RuleArgs) As Boolean
        ' Fills the gap instead of reporting it: a street without a country gets the company's
        ' PhysicalCountry default. When this runs before CountryRequired, that rule then finds a
        ' country and passes. Always returns True.
        If String.IsNullOrEmpty(target.Country) AndAlso Not String.IsNullOrEmpty(target.Street) Then
            target.Country = UserDefaultManager.GetManager.CM.PhysicalCountry
        End If

        Return True
    End Function

    ''' <summary>
    ''' Fails if a City, State, Post Code or Country are provided, but no Street.
    ''' </summary>
    ''' <param name="target">Item to check</param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function StreetRequired(target As IAddress, e As RuleArgs) As Boolean
        ' Fails when any of state, suburb, post code or country is filled while the street is
        ' empty. A suburb alone fails, and an address with all five fields empty passes.
        If (Not String.IsNullOrEmpty(target.State) OrElse
            Not String.IsNullOrEmpty(target.Suburb) OrElse
            Not String.IsNullOrEmpty(target.PostCode) OrElse
            Not String.IsNullOrEmpty(target.Country)) AndAlso
           String.IsNullOrEmpty(target.Street) Then
            e.Description = String.Format("{0} requires a value", e.PropertyName.ToFriendlyName)
            Return False
        End If
        Return True
    End Function

#End Region

#Region "Customer Group Rules"

    ''' <summary>
    ''' Same checks as ValidSupplierGroup, arranged differently. The transaction and branch-currency
    ''' tests run only when the stored group differs from the selection and the two groups'
    ''' currencies differ, so a change between groups of the same currency skips both. The
    ''' control-account warning sits outside that block and also runs for an unchanged group with
    ''' outstanding transactions; every account then matches and nothing is reported.
    ''' </summary>
    Public Shared Function ValidCustomerGroup(target As ICustomerRules, e As RuleArgs) As Boolean

        If Not target.GroupDetails.IsValid Then
            e.Description = "Customer group does not exist"
            Return False
        End If

        If target.IsActive AndAlso Not target.GroupDetails.Active Then
            e.Description = "Customer group must be active"
            Return False
        End If

        If target.Id > 0 Then
            Dim groupQuery As String = String.Format("SELECT {0} FROM {1} WHERE {2} = @CustomerId", "GroupId", "[dr].[Customer]", "CustomerId")
            Dim args As New Dictionary(Of String, Object)
            args.Add("@CustomerId", target.Id)
            Dim currentGroupId As Integer = ScalarCommand.Execute(Of Integer)(groupQuery, args)

            ' A stored group of 0 skips the currency tests; the account comparison further on also
            ' requires it to be above 0.
            If currentGroupId <> 0 Then
                If Not target.GroupDetails.Id = currentGroupId Then 'New or different group

                    If CustomerGroupDetailInfo.GetObject(currentGroupId).Currency.Id <> CustomerGroupDetailInfo.GetObject(target.GroupDetails.Id).Currency.Id Then

                        ' Transactions in any state block a currency change, while the later
                        ' account warning looks only at outstanding transactions.
                        If HasTransactionsRule.TransactionsExist(GetType(Debtors.Customer), target.Id) Then
                            e.Description = "Cannot change to selected group as it uses a different currency and transactions exist for this customer."
                            e.Severity = RuleSeverity.Error
                            Return False
                        End If

                        ' The placeholders expand to a count over customers joined to their groups
                        ' on GroupId. The count includes this customer's branches (HeadOfficeId
                        ' equal to this id) and its head office (CustomerId equal to
                        ' target.HeadOffice) when their group currency differs from the new
                        ' group's. Any nonzero count blocks the change with an error.
                        Dim query As String = String.Format("SELECT COUNT({6}) FROM {0} INNER JOIN {1} ON {0}.{5} = {1}.{6} WHERE ({2} = @CustomerId OR {3} = @HeadOfficeId) AND {4} <> @CurrencyId", "[dr].[Customer]", "[dr].[CustomerGroup]", "HeadOfficeId", "CustomerId", "CurrencyId", "GroupId", "CustomerGroupId")
                        Dim args2 As New Dictionary(Of String, Object)
                        args2.Add("@CustomerId", target.Id)
                        args2.Add("@CurrencyId", CustomerGroupDetailInfo.GetObject(target.GroupDetails.Id).Currency.Id)
                        args2.Add("@HeadOfficeId", target.HeadOffice)

                        If ScalarCommand.Execute(Of Integer)(query, args2) <> 0 Then
                            e.Description = "Cannot change to selected group as it uses a different currency than one of it's branches or head-office"
                            e.Severity = RuleSeverity.Error
                            Return False
                        End If

                    End If
                End If
            End If

            'Does this entity have transactions? If so warn if Customer Group doesn't have the same account
            If currentGroupId > 0 AndAlso HasTransactionsRule.OutstandingTransactionsExist(GetType(Debtors.Customer), target.Id) Then

                ' As in the supplier rule, each control account that differs between the stored
                ' and selected group adds a line to the warning. A new debtors control alone gives
                ' the heading plus one line.
                Dim currentGroup = CustomerGroupDetailInfo.GetObject(currentGroupId)
                Dim description As String = "Changing groups will require adjusting journals from account"
                Dim diffAccount As Boolean = False

                If Not currentGroup.DebtorsControl.Id.Equals(target.GroupDetails.DebtorsControl.Id) Then description = String.Format("{0} {1} {2}", description, vbCrLf, "Debtors Control") : diffAccount = True
                If Not currentGroup.DiscountsControl.Id.Equals(target.GroupDetails.DiscountsControl.Id) Then description = String.Format("{0} {1} {2}", description, vbCrLf, "Discounts Control") : diffAccount = True
                If Not currentGroup.TaxOnInvoiceControl.Id.Equals(target.GroupDetails.TaxOnInvoiceControl.Id) Then description = String.Format("{0} {1} {2}", description, vbCrLf, "Tax on Invoice Control") : diffAccount = True
                If Not currentGroup.VoluntaryControl.Id.Equals(target.GroupDetails.VoluntaryControl.Id) Then description = String.Format("{0} {1} {2}", description, vbCrLf, "Voluntary Control") : diffAccount = True
                If Not currentGroup.WithHoldingControl.Id.Equals(target.GroupDetails.WithHoldingControl.Id) Then description = String.Format("{0} {1} {2}", description, vbCrLf, "WithholdingControl") : diffAccount = True

                If diffAccount Then
                    e.Description = description
                    e.Severity = RuleSeverity.Warning
                    Return False
                End If

            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Validates the customer tax file number. Only validates if the value is provided
    ''' </summary>
    ''' <param name="target">Item to check</param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckTaxNumber(target As ICustomerRules, e As RuleArgs) As Boolean

        ' Export customers are never checked. For the AUS database country, a warning is raised
        ' when street, suburb, post code and state are blank after trimming and the tax number is
        ' empty; VB's = also treats a Nothing tax number as empty. Otherwise a non-empty tax
        ' number goes to CountryRules.ValidTaxFileNumber, and a customer with an address but no
        ' tax number passes.
        If target.TaxStatus <> Enumerations.CustomerTaxStatus.Export Then

            If UserDefaultManager.GetManager.CM.DatabaseCountry = Primitive.CountryInfo.AUS.Code AndAlso (target.PhysicalStreet.Trim = "" And
               target.PhysicalSuburb.Trim = "" And target.PhysicalPostCode.Trim = "" And target.PhysicalState.Trim = "" And target.TaxNumber = "") Then

                e.Severity = RuleSeverity.Warning
                e.Description = " ABN/Tax Number is required where no address is provided on transactions over $1000"
                Return False

            ElseIf Not String.IsNullOrEmpty(target.TaxNumber) Then
                ' The format check applies in every database country, and only when a tax number
                ' has been entered.
                Return CountryRules.ValidTaxFileNumber(target, e)
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Territory lookup: 0 passes, and any other id must be valid and Active in the cache.
    ''' </summary>
    Public Shared Function ValidTerritory(target As Object, e As RuleArgs) As Boolean

        Dim territoryParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), territoryParsed) Then
            If territoryParsed = 0 Then Return True

            Dim territoryObject = DetailInfoCache.GetCache.GetObject(Of TerritoryDetailInfo)(territoryParsed)
            e.Description = String.Format("{0} {1}", If(Not territoryObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return territoryObject.IsValid AndAlso territoryObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Industry lookup with a single Active flag and the same parse and zero handling.
    ''' </summary>
    Public Shared Function ValidIndustry(target As Object, e As RuleArgs) As Boolean

        Dim industryParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), industryParsed) Then
            If industryParsed = 0 Then Return True

            Dim industryObject = DetailInfoCache.GetCache.GetObject(Of IndustryDetailInfo)(industryParsed)
            e.Description = String.Format("{0} {1}", If(Not industryObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return industryObject.IsValid AndAlso industryObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sales representatives use a single Active flag; 0 means no representative chosen.
    ''' </summary>
    Public Shared Function ValidSalesRepresentative(target As Object, e As RuleArgs) As Boolean

        Dim repsParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), repsParsed) Then
            If repsParsed = 0 Then Return True

            Dim repsObject = DetailInfoCache.GetCache.GetObject(Of SalesRepresentativeDetailInfo)(repsParsed)
            e.Description = String.Format("{0} {1}", If(Not repsObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return repsObject.IsValid AndAlso repsObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Customer lookup from the detail cache: 0 passes, and any other id must be valid and Active.
    ''' </summary>
    Public Shared Function ValidCustomer(target As Object, e As RuleArgs) As Boolean

        Dim customerParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), customerParsed) Then
            If customerParsed = 0 Then Return True

            Dim customerObject = DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(customerParsed)
            e.Description = String.Format("{0} {1}", If(Not customerObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return customerObject.IsValid AndAlso customerObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

#End Region

#Region "Product Group Rules"

    ''' <summary>
    ''' Holds two rules. First, a product whose costing method is not Standard must keep
    ''' StandardCost at 0. Second, a saved Standard-cost product may not change StandardCost while
    ''' any ProductBalance row has a nonzero quantity. Example: 5 units at one location and a stored
    ''' cost of 10 make a new cost of 12 fail, while the same edit passes once every quantity is 0.
    ''' </summary>
    Public Shared Function ValidateStandardCost(target As IProductRules, e As RuleArgs) As Boolean

        If target.CostingMethod <> Enumerations.InventoryCostingMethod.Standard AndAlso target.StandardCost <> 0 Then
            e.Description = "Standard Cost can not be set for products that do not have a Costing Method of Standard"
            Return False
        ElseIf Not target.IsNew AndAlso target.CostingMethod = Enumerations.InventoryCostingMethod.Standard Then
            ' COUNT(1) of balance rows with a nonzero quantity, read as Decimal; only zero versus
            ' nonzero matters. The product id goes into the SQL text through placeholder {3}, and
            ' the stored cost is fetched only when that count is nonzero.
            Dim qty = ScalarCommand.Execute(Of Decimal)(String.Format("SELECT COUNT(1) FROM {0} WHERE {1} = {3} AND {2} <> 0", "[ic].[ProductBalance]", "ProductId", "Quantity", target.Id))
            If qty <> 0 AndAlso target.StandardCost <> ScalarCommand.Execute(Of Decimal)(String.Format("SELECT {0} FROM {1} WHERE {2} = {3}", "StandardCost", "[ic].[Product]", "ProductId", target.Id)) Then
                e.Description = "Standard Cost cannot be changed for a product with a non zero quantity"
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Tracking flags and tracking kinds must agree. AndAlso binds tighter than OrElse, so the
    ''' condition reads as two cases: stock-in or stock-out tracking allowed but neither serial nor
    ''' lot tracked, OrElse serial or lot tracked but neither direction allowed. Lot tracked with
    ''' both directions off fails, serial tracked with stock-out allowed passes, and nothing set at
    ''' all passes.
    ''' </summary>
    Public Shared Function ValidTrackingOptions(target As IProductRules, e As RuleArgs) As Boolean

        If (target.AllowTrackingOnStockIn OrElse target.AllowTrackingOnStockOut) AndAlso Not target.IsSerialTracked AndAlso Not target.IsLotTracked OrElse
            (target.IsSerialTracked Or target.IsLotTracked) AndAlso (Not target.AllowTrackingOnStockIn And Not target.AllowTrackingOnStockOut) Then
            e.Description = "A product with tracking must either be marked as serial tracked, lot tracked or both"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Negative stock is possible only for diminishing stock; a product that does not diminish may
    ''' not have AllowNegativeStock set.
    ''' </summary>
    Public Shared Function CheckAllowNegativeStock(target As IProductRules, e As RuleArgs) As Boolean

        If target.AllowNegativeStock AndAlso Not target.IsDiminishingStock Then
            e.Description = "Non diminishing stock can not allow negative stock"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' With AllowNegativeStock on, only Average or Standard costing is accepted. With the flag off,
    ''' every costing method passes.
    ''' </summary>
    Public Shared Function ValidateNegativeStockOption(target As IProductRules, e As RuleArgs) As Boolean

        If target.AllowNegativeStock AndAlso (target.CostingMethod <> Enumerations.InventoryCostingMethod.Average AndAlso target.CostingMethod <> Enumerations.InventoryCostingMethod.Standard) Then
            e.Description = "Invalid Costing Method for Allow Negative Stock. Costing Method must be Average or Standard."
            Return False
        End If

        Return True

    End Function

    Public Shared Function AllowNegativeStockOff(target As IProductRules, e As RuleArgs) As Boolean

        ' Turning the option off is refused while any location balance for the product is below
        ' zero. Because of AndAlso, the count query runs only when AllowNegativeStock is False;
        ' the product id is formatted into the SQL text.
        If Not target.AllowNegativeStock AndAlso ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT(1) FROM {0} WHERE {1} = {3} AND Quantity < 0", "[ic].[ProductBalance]", "ProductId", "Quantity", target.Id)) > 0 Then
            e.Description = "Allow Negative Stock must be on if any location has a negative quantity."
            Return False
        End If

        Return True

    End Function

#End Region

#Region "Product Rules"

    ''' <summary>
    ''' Late-bound product group lookup: 0 passes, and any other id must be valid and Active. The
    ''' text says "product group" instead of using the property name.
    ''' </summary>
    Public Shared Function ValidProductGroup(target As Object, e As RuleArgs) As Boolean

        Dim groupParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), groupParsed) Then
            If groupParsed = 0 Then Return True

            Dim groupObject = DetailInfoCache.GetCache.GetObject(Of Inventory.ProductGroupDetailInfo)(groupParsed)
            e.Description = String.Format("{0} product group", If(Not groupObject.IsValid, "Invalid", "Inactive"))
            Return groupObject.IsValid AndAlso groupObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Group check for product records. Error severity is set first, so existence and active
    ''' failures report as errors; it is lowered to Warning only for the account notice. An inactive
    ''' product passes once its group exists. Posting accounts must be valid only when the product
    ''' posts by product group. For saved products with outstanding transactions, the stored group's
    ''' control accounts are compared with the selection's.
    ''' </summary>
    Public Shared Function ValidProductGroup(target As IProductRules, e As RuleArgs) As Boolean

        e.Severity = RuleSeverity.Error
        If Not target.GroupDetails.IsValid Then
            e.Description = "Inventory group does not exist"
            Return False
        End If

        If target.IsActive AndAlso Not target.GroupDetails.Active Then
            e.Description = "Inventory group must be active"
            Return False
        End If

        ' An inactive product may keep an inactive group, and it skips the posting and
        ' group-change checks.
        If Not target.IsActive Then Return True

        If target.PostingMethod = Enumerations.InventoryPostByMethod.ProductGroup AndAlso Not target.GroupDetails.ArePostingAccountsValid Then
            e.Description = "Invalid posting accounts"
            Return False
        End If

        If target.Id > 0 Then
            ' The stored group is read only when outstanding transactions exist, so products
            ' without them change groups freely.
            If HasTransactionsRule.OutstandingTransactionsExist(GetType(Inventory.Product), target.Id) Then
                Dim groupIdQuery As String = String.Format("SELECT {0} FROM {1} WHERE {2} = @ProductId", "ProductGroupId", "[ic].[Product]", "ProductId")
                Dim args As New Dictionary(Of String, Object)
                args.Add("@ProductId", target.Id)
                Dim currentGroupId As Integer = ScalarCommand.Execute(Of Integer)(groupIdQuery, args)

                ' A stored group of 0 skips the comparison. There is no early exit for an
                ' unchanged group; with the same group every account id matches and no warning
                ' results.
                If currentGroupId > 0 Then
                    Dim currentGroup = DetailInfoCache.GetCache.GetObject(Of Inventory.ProductGroupDetailInfo)(currentGroupId)
                    Dim newGroup = target.GroupDetails
                    Dim sb As New System.Text.StringBuilder
                    sb.AppendLine("Changing groups will require adjusting journals for")
                    Dim diffAccount As Boolean = False

                    ' Each differing control account adds a tab-indented line under the heading
                    ' and sets diffAccount. New sales and inventory controls, for example, give
                    ' two lines.
                    If Not currentGroup.ClosingInventoryControl.Id.Equals(newGroup.ClosingInventoryControl.Id) Then sb.AppendLine($"{vbTab}Closing Inventory Control") : diffAccount = True
                    If Not currentGroup.InventoryControl.Id.Equals(newGroup.InventoryControl.Id) Then sb.AppendLine($"{vbTab}Inventory Control") : diffAccount = True
                    If Not currentGroup.PurchasesAccrualControl.Id.Equals(newGroup.PurchasesAccrualControl.Id) Then sb.AppendLine($"{vbTab}Purchases Accrual Control") : diffAccount = True
                    If Not currentGroup.PurchasesControl.Id.Equals(newGroup.PurchasesControl.Id) Then sb.AppendLine($"{vbTab}Purchases Control") : diffAccount = True
                    If Not currentGroup.SalesAccrualControl.Id.Equals(newGroup.SalesAccrualControl.Id) Then sb.AppendLine($"{vbTab}Sales Accrual Control") : diffAccount = True
                    If Not currentGroup.SalesControl.Id.Equals(newGroup.SalesControl.Id) Then sb.AppendLine($"{vbTab}Sales Control") : diffAccount = True

                    If diffAccount Then
                        e.Description = sb.ToString
                        e.Severity = RuleSeverity.Warning
                        Return False
                    End If

                End If
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Price scale lookup with a single Active flag; 0 passes as no price scale chosen.
    ''' </summary>
    Public Shared Function ValidPriceScale(target As Object, e As RuleArgs) As Boolean

        Dim priceScaleParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), priceScaleParsed) Then
            If priceScaleParsed = 0 Then Return True

            Dim priceScaleObject = DetailInfoCache.GetCache.GetObject(Of Inventory.PriceScaleDetailInfo)(priceScaleParsed)
            e.Description = String.Format("{0} {1}", If(Not priceScaleObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return priceScaleObject.IsValid AndAlso priceScaleObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Unit of measure lookup. The text names "Unit of Measure" directly rather than the property.
    ''' </summary>
    Public Shared Function ValidUnitOfMeasure(target As Object, e As RuleArgs) As Boolean

        Dim unitOfMeasureParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), unitOfMeasureParsed) Then
            If unitOfMeasureParsed = 0 Then Return True

            Dim unitOfMeasureObject = DetailInfoCache.GetCache.GetObject(Of Inventory.UnitOfMeasureDetailInfo)(unitOfMeasureParsed)
            e.Description = String.Format("{0} Unit of Measure", If(Not unitOfMeasureObject.IsValid, "Invalid", "Inactive"))
            Return unitOfMeasureObject.IsValid AndAlso unitOfMeasureObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Base product lookup, reused by the service, job, inventory, sale and purchase product rules,
    ''' which each add a permission flag on top.
    ''' </summary>
    Public Shared Function ValidProduct(target As Object, e As RuleArgs) As Boolean

        Dim productParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), productParsed) Then
            If productParsed = 0 Then Return True

            Dim productObject = DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(productParsed)
            e.Description = String.Format("{0} Product", If(Not productObject.IsValid, "Invalid", "Inactive"))
            Return productObject.IsValid AndAlso productObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Validity and active state come from the target's own StructuredProductDetails rather than
    ''' from DetailInfoCache. The result therefore reflects whatever details object the target
    ''' currently holds.
    ''' </summary>
    Public Shared Function ValidStructuredProduct(target As Inventory.Transaction.IStructuredProductDetail, e As RuleArgs) As Boolean

        Dim productParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), productParsed) Then
            If productParsed = 0 Then Return True 'Allow empty but not invalid. This is done in the collection

            e.Description = String.Format("{0} Structured Product", If(Not target.StructuredProductDetails.IsValid, "Invalid", "Inactive"))
            Return target.StructuredProductDetails.IsValid AndAlso target.StructuredProductDetails.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Runs ValidProduct first and keeps its description when that fails. Only when the basic check
    ''' passes and the id is nonzero is the product read again from the cache and AllowService
    ''' tested; a failure there replaces the description. When the flag is set, the method returns
    ''' basicValid, which is True at that point.
    ''' </summary>
    Public Shared Function ValidServiceProduct(target As Object, e As RuleArgs) As Boolean

        Dim basicValid As Boolean = ValidProduct(target, e)

        Dim productParsed As Integer
        If basicValid AndAlso Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), productParsed) AndAlso productParsed <> 0 Then
            Dim productObject = DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(productParsed)
            If Not productObject.AllowService Then
                e.Description = "This product is not flagged for service transactions"
                Return False
            End If
        End If

        Return basicValid

    End Function

    ''' <summary>
    ''' Same two-stage check as ValidServiceProduct, with AllowJobs as the extra flag.
    ''' </summary>
    Public Shared Function ValidJobProduct(target As Object, e As RuleArgs) As Boolean

        Dim basicValid As Boolean = ValidProduct(target, e)

        Dim productParsed As Integer
        If basicValid AndAlso Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), productParsed) AndAlso productParsed <> 0 Then
            Dim productObject = DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(productParsed)
            If Not productObject.AllowJobs Then
                e.Description = "This product is not flagged for job transactions"
                Return False
            End If
        End If

        Return basicValid

    End Function

    ''' <summary>
    ''' Two-stage check with AllowInventory as the extra flag. Unlike the service and job variants
    ''' there is no nonzero test. An id of 0 that passes ValidProduct is therefore still looked up
    ''' in the cache, and its AllowInventory flag decides.
    ''' </summary>
    Public Shared Function ValidInventoryProduct(target As Object, e As RuleArgs) As Boolean

        Dim basicValid As Boolean = ValidProduct(target, e)

        Dim productParsed As Integer
        If basicValid AndAlso Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), productParsed) Then
            Dim productObject = DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(productParsed)
            If Not productObject.AllowInventory Then
                e.Description = "This product is not flagged for inventory transactions"
                Return False
            End If
        End If

        Return basicValid

    End Function

    ''' <summary>
    ''' Same shape as ValidInventoryProduct with AllowSales; an id of 0 is also looked up here.
    ''' </summary>
    Public Shared Function ValidSaleProduct(target As Object, e As RuleArgs) As Boolean

        Dim basicValid As Boolean = ValidProduct(target, e)

        Dim productParsed As Integer
        If basicValid AndAlso Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), productParsed) Then
            Dim productObject = DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(productParsed)
            If Not productObject.AllowSales Then
                e.Description = "This product is not flagged for sale transactions"
                Return False
            End If
        End If

        Return basicValid

    End Function

    ''' <summary>
    ''' Same shape as ValidInventoryProduct with AllowPurchases.
    ''' </summary>
    Public Shared Function ValidPurchaseProduct(target As Object, e As RuleArgs) As Boolean

        Dim basicValid As Boolean = ValidProduct(target, e)

        Dim productParsed As Integer
        If basicValid AndAlso Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), productParsed) Then
            Dim productObject = DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(productParsed)
            If Not productObject.AllowPurchases Then
                e.Description = "This product is not flagged for purchase transactions"
                Return False
            End If
        End If

        Return basicValid

    End Function

#End Region

#Region "Job Rules"

    ''' <summary>
    ''' Job lookup from the job-costing detail cache: 0 passes, and any other id must be valid and
    ''' Active.
    ''' </summary>
    Public Shared Function ValidJob(target As Object, e As RuleArgs) As Boolean

        Dim jobParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), jobParsed) Then
            If jobParsed = 0 Then Return True

            Dim jobObject = DetailInfoCache.GetCache.GetObject(Of JobCosting.JobDetailInfo)(jobParsed)
            e.Description = String.Format("{0} {1}", If(Not jobObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return jobObject.IsValid AndAlso jobObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' StatusDetailInfo is shared across areas. A status suits jobs only while JobActive; the
    ''' activity, case-file and service status rules read their own flags.
    ''' </summary>
    Public Shared Function ValidJobStatus(target As Object, e As RuleArgs) As Boolean

        Dim jobStatusParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), jobStatusParsed) Then
            If jobStatusParsed = 0 Then Return True

            Dim jobStatusObject = DetailInfoCache.GetCache.GetObject(Of StatusDetailInfo)(jobStatusParsed)
            e.Description = String.Format("{0} {1}", If(Not jobStatusObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return jobStatusObject.IsValid AndAlso jobStatusObject.JobActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Stage lookup from the job-costing cache with a single Active flag.
    ''' </summary>
    Public Shared Function ValidStage(target As Object, e As RuleArgs) As Boolean

        Dim stageParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), stageParsed) Then
            If stageParsed = 0 Then Return True

            Dim stageObject = DetailInfoCache.GetCache.GetObject(Of JobCosting.StageDetailInfo)(stageParsed)
            e.Description = String.Format("{0} {1}", If(Not stageObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return stageObject.IsValid AndAlso stageObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Cost centre lookup with a single Active flag; 0 means none chosen.
    ''' </summary>
    Public Shared Function ValidCostCentre(target As Object, e As RuleArgs) As Boolean

        Dim centreParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), centreParsed) Then
            If centreParsed = 0 Then Return True

            Dim centreObject = DetailInfoCache.GetCache.GetObject(Of JobCosting.CostCentreDetailInfo)(centreParsed)
            e.Description = String.Format("{0} {1}", If(Not centreObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return centreObject.IsValid AndAlso centreObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Late-bound job group lookup by id. The IJobRules overload of ValidJobGroup performs the
    ''' fuller group-change checks.
    ''' </summary>
    Public Shared Function ValidJobGroup(target As Object, e As RuleArgs) As Boolean

        Dim groupParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), groupParsed) Then
            If groupParsed = 0 Then Return True

            Dim groupObject = DetailInfoCache.GetCache.GetObject(Of JobCosting.JobGroupDetailInfo)(groupParsed)
            e.Description = String.Format("{0} {1}", If(Not groupObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return groupObject.IsValid AndAlso groupObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Cost category lookup with a single Active flag.
    ''' </summary>
    Public Shared Function ValidCostCategory(target As Object, e As RuleArgs) As Boolean

        Dim categoryParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), categoryParsed) Then
            If categoryParsed = 0 Then Return True

            Dim categoryObject = DetailInfoCache.GetCache.GetObject(Of JobCosting.CostCategoryDetailInfo)(categoryParsed)
            e.Description = String.Format("{0} {1}", If(Not categoryObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return categoryObject.IsValid AndAlso categoryObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Labour type lookup with a single Active flag.
    ''' </summary>
    Public Shared Function ValidLabourType(target As Object, e As RuleArgs) As Boolean

        Dim labourTypeParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), labourTypeParsed) Then
            If labourTypeParsed = 0 Then Return True

            Dim labourTypeObject = DetailInfoCache.GetCache.GetObject(Of JobCosting.LabourTypeDetailInfo)(labourTypeParsed)
            e.Description = String.Format("{0} {1}", If(Not labourTypeObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return labourTypeObject.IsValid AndAlso labourTypeObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Labour rates carry job and service flags. This rule reads JobActive; ValidServiceLabourRate
    ''' reads ServiceActive.
    ''' </summary>
    Public Shared Function ValidJobLabourRate(target As Object, e As RuleArgs) As Boolean

        Dim rateParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), rateParsed) Then
            If rateParsed = 0 Then Return True

            Dim rateObject = DetailInfoCache.GetCache.GetObject(Of JobCosting.LabourRateDetailInfo)(rateParsed)
            e.Description = String.Format("{0} {1}", If(Not rateObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return rateObject.IsValid AndAlso rateObject.JobActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Staff from the job-costing cache qualify for jobs while JobActive; ValidServiceStaff reads
    ''' ServiceActive on the same object.
    ''' </summary>
    Public Shared Function ValidJobStaff(target As Object, e As RuleArgs) As Boolean

        Dim rateParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), rateParsed) Then
            If rateParsed = 0 Then Return True

            Dim staffObject = DetailInfoCache.GetCache.GetObject(Of JobCosting.StaffDetailInfo)(rateParsed)
            e.Description = String.Format("{0} {1}", If(Not staffObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return staffObject.IsValid AndAlso staffObject.JobActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same structure as the product-group rule: errors for a missing group and for an active job
    ''' in an inactive group, then inactive jobs pass. For a saved job the stored group is read. The
    ''' account warning applies only when the job posts by job group and has outstanding
    ''' transactions, and it compares four control accounts.
    ''' </summary>
    Public Shared Function ValidJobGroup(target As IJobRules, e As RuleArgs) As Boolean

        e.Severity = RuleSeverity.Error
        If Not target.GroupDetails.IsValid Then
            e.Description = "Job group does not exist"
            Return False
        End If

        If target.IsActive AndAlso Not target.GroupDetails.Active Then
            e.Description = "Job group must be active"
            Return False
        End If

        If Not target.IsActive Then Return True

        If target.Id > 0 Then
            Dim groupIdQuery As String = String.Format("SELECT {0} FROM {1} WHERE {2} = @JobId", "JobGroupId", "[jc].[Job]", "JobId")
            Dim args As New Dictionary(Of String, Object)
            args.Add("@JobId", target.Id)
            Dim currentGroupId As Integer = ScalarCommand.Execute(Of Integer)(groupIdQuery, args)

            ' With AndAlso, the outstanding-transaction query comes last, so it runs only for jobs
            ' that post by job group and have a stored group.
            If currentGroupId > 0 AndAlso target.JobPostByMethod = Enumerations.JobPostByMethod.JobGroup AndAlso
                HasTransactionsRule.OutstandingTransactionsExist(GetType(JobCosting.Job), target.Id) Then
                'Changing groups will require adjusting journals for Sales Control, Purchases Control, WorkInProgress Control"
                Dim currentGroup = DetailInfoCache.GetCache.GetObject(Of JobCosting.JobGroupDetailInfo)(currentGroupId)
                Dim newGroup = target.GroupDetails
                Dim sb As New System.Text.StringBuilder

                sb.AppendLine("Changing groups will require adjusting journals for")
                Dim diffAccount = False

                If Not currentGroup.SalesControl.Id.Equals(newGroup.SalesControl.Id) Then sb.AppendLine($"{vbTab}Sales Control") : diffAccount = True
                If Not currentGroup.PurchasesControl.Id.Equals(newGroup.PurchasesControl.Id) Then sb.AppendLine($"{vbTab}Purchases Control") : diffAccount = True
                If Not currentGroup.WorkInProgressControl.Id.Equals(newGroup.WorkInProgressControl.Id) Then sb.AppendLine($"{vbTab}Work In Progress Control") : diffAccount = True
                If Not currentGroup.ClosingWorkInProgressControl.Id.Equals(newGroup.ClosingWorkInProgressControl.Id) Then sb.AppendLine($"{vbTab}Closing Work InProgress Control") : diffAccount = True

                If diffAccount Then
                    e.Description = sb.ToString
                    e.Severity = RuleSeverity.Warning
                    Return False
                End If

            End If

        End If

        Return True

    End Function

#End Region

    ''' <summary>
    ''' Activity priorities read ActivityActive on the shared PriorityDetailInfo.
    ''' </summary>
    Public Shared Function ValidActivityPriority(target As Object, e As RuleArgs) As Boolean

        Dim priorityParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), priorityParsed) Then
            If priorityParsed = 0 Then Return True

            Dim priorityObject = DetailInfoCache.GetCache.GetObject(Of PriorityDetailInfo)(priorityParsed)
            e.Description = String.Format("{0} {1}", If(Not priorityObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return priorityObject.IsValid AndAlso priorityObject.ActivityActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Activity statuses read ActivityActive on the shared StatusDetailInfo.
    ''' </summary>
    Public Shared Function ValidActivityStatus(target As Object, e As RuleArgs) As Boolean

        Dim statusParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), statusParsed) Then
            If statusParsed = 0 Then Return True

            Dim statusObject = DetailInfoCache.GetCache.GetObject(Of StatusDetailInfo)(statusParsed)
            e.Description = String.Format("{0} {1}", If(Not statusObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return statusObject.IsValid AndAlso statusObject.ActivityActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Beyond validity and CaseFileActive, the priority must list the target's Category in its
    ''' CaseFileCategories. A priority allowed for categories 2 and 3 fails for a case file in
    ''' category 4 with "Cannot be used with this category". Category is read by name and parsed
    ''' with Integer.Parse, so the target needs a Category property holding an integer, or a
    ''' FormatException escapes.
    ''' </summary>
    Public Shared Function ValidCaseFilePriority(target As Object, e As RuleArgs) As Boolean

        Dim priorityParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), priorityParsed) Then
            If priorityParsed = 0 Then Return True

            Dim priorityObject = DetailInfoCache.GetCache.GetObject(Of PriorityDetailInfo)(priorityParsed)
            e.Description = String.Format("{0} {1}", If(Not priorityObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            If Not priorityObject.IsValid OrElse Not priorityObject.CaseFileActive Then
                Return False
            ElseIf Not priorityObject.CaseFileCategories.Contains(Integer.Parse(Convert.ToString(CallByName(target, "Category", CallType.Get)))) Then
                e.Description = "Cannot be used with this category"
                Return False
            Else
                Return True
            End If
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Status counterpart of ValidCaseFilePriority: CaseFileActive, plus the target's Category
    ''' appearing in CaseFileCategories.
    ''' </summary>
    Public Shared Function ValidCaseFileStatus(target As Object, e As RuleArgs) As Boolean

        Dim statusParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), statusParsed) Then
            If statusParsed = 0 Then Return True

            Dim statusObject = DetailInfoCache.GetCache.GetObject(Of StatusDetailInfo)(statusParsed)
            e.Description = String.Format("{0} {1}", If(Not statusObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            If Not statusObject.IsValid OrElse Not statusObject.CaseFileActive Then
                Return False
            ElseIf Not statusObject.CaseFileCategories.Contains(Integer.Parse(Convert.ToString(CallByName(target, "Category", CallType.Get)))) Then
                e.Description = "Cannot be used with this category"
                Return False
            Else
                Return True
            End If
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' An activity category counts as usable when any one of its remark, email, phone call or task
    ''' flags is on. It fails as Inactive only when all four are off.
    ''' </summary>
    Public Shared Function ValidActivityCategory(target As Object, e As RuleArgs) As Boolean

        Dim categoryParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), categoryParsed) Then
            If categoryParsed = 0 Then Return True

            Dim categoryObject = DetailInfoCache.GetCache.GetObject(Of ContactManagement.ActivityCategoryDetailInfo)(categoryParsed)
            e.Description = String.Format("{0} {1}", If(Not categoryObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return categoryObject.IsValid AndAlso (categoryObject.RemarkActive OrElse categoryObject.EmailActive OrElse categoryObject.PhoneCallActive OrElse categoryObject.TaskActive)
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Case file category lookup with a single Active flag.
    ''' </summary>
    Public Shared Function ValidCaseFileCategory(target As Object, e As RuleArgs) As Boolean

        Dim categoryParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), categoryParsed) Then
            If categoryParsed = 0 Then Return True

            Dim categoryObject = DetailInfoCache.GetCache.GetObject(Of ContactManagement.CaseFileCategoryDetailInfo)(categoryParsed)
            e.Description = String.Format("{0} {1}", If(Not categoryObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return categoryObject.IsValid AndAlso categoryObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Case file sub-category lookup with a single Active flag.
    ''' </summary>
    Public Shared Function ValidCaseFileSubCategory(target As Object, e As RuleArgs) As Boolean

        Dim subcategoryParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), subcategoryParsed) Then
            If subcategoryParsed = 0 Then Return True

            Dim subcategoryObject = DetailInfoCache.GetCache.GetObject(Of ContactManagement.CaseFileSubCategoryDetailInfo)(subcategoryParsed)
            e.Description = String.Format("{0} {1}", If(Not subcategoryObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return subcategoryObject.IsValid AndAlso subcategoryObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

#Region "User Rights"

    ''' <summary>
    ''' Warns when the current user does not belong to the role in the property. The parse result is
    ''' not checked, so unparsable text leaves roleParsed at 0 and the query runs for role 0; there
    ''' is no zero shortcut as in the lookup rules. Passes when admin.UserRoles has a row for this
    ''' role and user.
    ''' </summary>
    Public Shared Function WarnIfUserNotInRole(target As Object, e As RuleArgs) As Boolean

        Dim roleParsed As Integer
        Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), roleParsed)

        e.Severity = RuleSeverity.Warning
        e.Description = "You are not a member of this role"
        Return ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} WHERE {1} = @RoleId AND {2} = @UserId", "[admin].[UserRoles]", "RoleId", "UserId"), New Dictionary(Of String, Object) From {
            {"@RoleId", roleParsed},
            {"@UserId", Security.Principal.CurrentPrincipal.UserId}
        })

    End Function

#End Region

#Region "Contact Manager Rules"

    ''' <summary>
    ''' Campaign lookup with a single Active flag; 0 passes.
    ''' </summary>
    Public Shared Function ValidCampaign(target As Object, e As RuleArgs) As Boolean

        Dim campaignParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), campaignParsed) Then
            If campaignParsed = 0 Then Return True

            Dim campaignObject = DetailInfoCache.GetCache.GetObject(Of ContactManagement.CampaignDetailInfo)(campaignParsed)
            e.Description = String.Format("{0} {1}", If(Not campaignObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return campaignObject.IsValid AndAlso campaignObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sales category lookup with a single Active flag.
    ''' </summary>
    Public Shared Function ValidSalesCategory(target As Object, e As RuleArgs) As Boolean

        Dim categoryParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), categoryParsed) Then
            If categoryParsed = 0 Then Return True

            Dim categoryObject = DetailInfoCache.GetCache.GetObject(Of ContactManagement.SalesCategoryDetailInfo)(categoryParsed)
            e.Description = String.Format("{0} {1}", If(Not categoryObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return categoryObject.IsValid AndAlso categoryObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sales process lookup with a single Active flag.
    ''' </summary>
    Public Shared Function ValidSalesProcess(target As Object, e As RuleArgs) As Boolean

        Dim processParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), processParsed) Then
            If processParsed = 0 Then Return True

            Dim processObject = DetailInfoCache.GetCache.GetObject(Of ContactManagement.SalesProcessDetailInfo)(processParsed)
            e.Description = String.Format("{0} {1}", If(Not processObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return processObject.IsValid AndAlso processObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sales source lookup with a single Active flag.
    ''' </summary>
    Public Shared Function ValidSalesSource(target As Object, e As RuleArgs) As Boolean

        Dim sourceParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), sourceParsed) Then
            If sourceParsed = 0 Then Return True

            Dim sourceObject = DetailInfoCache.GetCache.GetObject(Of ContactManagement.SalesSourceDetailInfo)(sourceParsed)
            e.Description = String.Format("{0} {1}", If(Not sourceObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return sourceObject.IsValid AndAlso sourceObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Fixed asset lookup, with the same parse, zero and Active handling as the other lookup rules.
    ''' </summary>
    Public Shared Function ValidFixedAsset(target As Object, e As RuleArgs) As Boolean

        Dim assetParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), assetParsed) Then
            If assetParsed = 0 Then Return True

            Dim assetObject = DetailInfoCache.GetCache.GetObject(Of FixedAssets.FixedAssetDetailInfo)(assetParsed)
            e.Description = String.Format("{0} {1}", If(Not assetObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return assetObject.IsValid AndAlso assetObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

#End Region

#Region "Fixed Asset Rules"
    ''' <summary>
    ''' Same shape as ValidJobGroup, without a posting-method condition. For a saved active asset
    ''' with a stored group and outstanding transactions, seven control accounts of the stored and
    ''' selected groups are compared. Each difference adds a line to the warning.
    ''' </summary>
    Public Shared Function ValidFixedAssetGroup(target As IFixedAssetRules, e As RuleArgs) As Boolean

        e.Severity = RuleSeverity.Error
        If Not target.GroupDetails.IsValid Then
            e.Description = "Fixed asset group does not exist"
            Return False
        End If

        If target.IsActive AndAlso Not target.GroupDetails.Active Then
            e.Description = "Fixed asset group must be active"
            Return False
        End If

        If Not target.IsActive Then Return True

        If target.Id > 0 Then
            Dim groupIdQuery As String = String.Format("SELECT {0} FROM {1} WHERE {2} = @FixedAssetId", "GroupId", "[fa].[FixedAsset]", "FixedAssetId")
            Dim args As New Dictionary(Of String, Object)
            args.Add("@FixedAssetId", target.Id)
            ' Reads the group id stored in fa.FixedAsset for this asset; 0 skips the comparison.
            Dim currentGroupId As Integer = ScalarCommand.Execute(Of Integer)(groupIdQuery, args)

            If currentGroupId > 0 AndAlso
                HasTransactionsRule.OutstandingTransactionsExist(GetType(FixedAssets.FixedAsset), target.Id) Then

                Dim currentGroup As FixedAssets.FixedAssetGroupDetailInfo = DetailInfoCache.GetCache.GetObject(Of FixedAssets.FixedAssetGroupDetailInfo)(currentGroupId)
                Dim newGroup As FixedAssets.FixedAssetGroupDetailInfo = target.GroupDetails

                Dim sb As New System.Text.StringBuilder

                sb.AppendLine("Changing groups will require adjusting journals for")

                Dim diffAccount As Boolean = False

                If Not currentGroup.AcquisitionControl.Id.Equals(newGroup.AcquisitionControl.Id) Then sb.AppendLine($"{vbTab}Acquisition Control") : diffAccount = True
                If Not currentGroup.DisposalControl.Id.Equals(newGroup.DisposalControl.Id) Then sb.AppendLine($"{vbTab}Disposal Control") : diffAccount = True
                If Not currentGroup.AccumulatedDepreciationControl.Id.Equals(newGroup.AccumulatedDepreciationControl.Id) Then sb.AppendLine($"{vbTab}Accumulated Depreciation Control") : diffAccount = True
                If Not currentGroup.DepreciationControl.Id.Equals(newGroup.DepreciationControl.Id) Then sb.AppendLine($"{vbTab}Depreciation Control") : diffAccount = True
                If Not currentGroup.GainOnDisposalControl.Id.Equals(newGroup.GainOnDisposalControl.Id) Then sb.AppendLine($"{vbTab}Gain On Disposal Control") : diffAccount = True
                If Not currentGroup.LossOnDisposalControl.Id.Equals(newGroup.LossOnDisposalControl.Id) Then sb.AppendLine($"{vbTab}Loss On Disposal Control") : diffAccount = True
                If Not currentGroup.MaintenanceControl.Id.Equals(newGroup.MaintenanceControl.Id) Then sb.AppendLine($"{vbTab}Maintenance Control") : diffAccount = True

                If diffAccount Then
                    e.Description = sb.ToString
                    e.Severity = RuleSeverity.Warning
                    Return False
                End If

            End If

        End If

        Return True

    End Function
#End Region

#Region "Services Rules"

    ''' <summary>
    ''' Service item lookup with a single Active flag.
    ''' </summary>
    Public Shared Function ValidServiceItem(target As Object, e As RuleArgs) As Boolean

        Dim itemParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), itemParsed) Then
            If itemParsed = 0 Then Return True

            Dim serviceItemObject = DetailInfoCache.GetCache.GetObject(Of Service.ServiceItemDetailInfo)(itemParsed)
            e.Description = String.Format("{0} {1}", If(Not serviceItemObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return serviceItemObject.IsValid AndAlso serviceItemObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Service request lookup with a single Active flag.
    ''' </summary>
    Public Shared Function ValidServiceRequest(target As Object, e As RuleArgs) As Boolean

        Dim requestParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), requestParsed) Then
            If requestParsed = 0 Then Return True

            Dim requestObject = DetailInfoCache.GetCache.GetObject(Of Service.ServiceRequestDetailInfo)(requestParsed)
            e.Description = String.Format("{0} {1}", If(Not requestObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return requestObject.IsValid AndAlso requestObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads ServiceActive on the job-costing staff object, so a staff member active only for jobs
    ''' fails here.
    ''' </summary>
    Public Shared Function ValidServiceStaff(target As Object, e As RuleArgs) As Boolean

        Dim rateParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), rateParsed) Then
            If rateParsed = 0 Then Return True

            Dim staffObject = DetailInfoCache.GetCache.GetObject(Of JobCosting.StaffDetailInfo)(rateParsed)
            e.Description = String.Format("{0} {1}", If(Not staffObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return staffObject.IsValid AndAlso staffObject.ServiceActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads ServiceActive on the shared labour rate object.
    ''' </summary>
    Public Shared Function ValidServiceLabourRate(target As Object, e As RuleArgs) As Boolean

        Dim rateParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), rateParsed) Then
            If rateParsed = 0 Then Return True

            Dim rateObject = DetailInfoCache.GetCache.GetObject(Of JobCosting.LabourRateDetailInfo)(rateParsed)
            e.Description = String.Format("{0} {1}", If(Not rateObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return rateObject.IsValid AndAlso rateObject.ServiceActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads ServiceActive on the shared priority object.
    ''' </summary>
    Public Shared Function ValidServicePriority(target As Object, e As RuleArgs) As Boolean

        Dim priorityParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), priorityParsed) Then
            If priorityParsed = 0 Then Return True

            Dim priorityObject = DetailInfoCache.GetCache.GetObject(Of PriorityDetailInfo)(priorityParsed)
            e.Description = String.Format("{0} {1}", If(Not priorityObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return priorityObject.IsValid AndAlso priorityObject.ServiceActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Department lookup from the service cache with a single Active flag.
    ''' </summary>
    Public Shared Function ValidServiceDepartment(target As Object, e As RuleArgs) As Boolean

        Dim departmentParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), departmentParsed) Then
            If departmentParsed = 0 Then Return True

            Dim departmentObject = DetailInfoCache.GetCache.GetObject(Of Service.DepartmentDetailInfo)(departmentParsed)
            e.Description = String.Format("{0} {1}", If(Not departmentObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return departmentObject.IsValid AndAlso departmentObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Area lookup from the service cache with a single Active flag.
    ''' </summary>
    Public Shared Function ValidServiceArea(target As Object, e As RuleArgs) As Boolean

        Dim areaParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), areaParsed) Then
            If areaParsed = 0 Then Return True

            Dim areaObject = DetailInfoCache.GetCache.GetObject(Of Service.AreaDetailInfo)(areaParsed)
            e.Description = String.Format("{0} {1}", If(Not areaObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return areaObject.IsValid AndAlso areaObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads ServiceActive on the shared status object.
    ''' </summary>
    Public Shared Function ValidServiceStatus(target As Object, e As RuleArgs) As Boolean

        Dim statusParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), statusParsed) Then
            If statusParsed = 0 Then Return True

            Dim statusObject = DetailInfoCache.GetCache.GetObject(Of StatusDetailInfo)(statusParsed)
            e.Description = String.Format("{0} {1}", If(Not statusObject?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return statusObject.IsValid AndAlso statusObject.ServiceActive
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Request type lookup with a single Active flag.
    ''' </summary>
    Public Shared Function ValidServiceRequestType(target As Object, e As RuleArgs) As Boolean

        Dim requestTypeParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), requestTypeParsed) Then
            If requestTypeParsed = 0 Then Return True

            Dim serviceRequestType = DetailInfoCache.GetCache.GetObject(Of Service.RequestTypeDetailInfo)(requestTypeParsed)
            e.Description = String.Format("{0} {1}", If(Not serviceRequestType?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return serviceRequestType.IsValid AndAlso serviceRequestType.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Request template lookup with a single Active flag.
    ''' </summary>
    Public Shared Function ValidServiceRequestTemplate(target As Object, e As RuleArgs) As Boolean

        Dim requestTemplateParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), requestTemplateParsed) Then
            If requestTemplateParsed = 0 Then Return True

            Dim serviceRequestTemplate = DetailInfoCache.GetCache.GetObject(Of Service.RequestTemplateDetailInfo)(requestTemplateParsed)
            e.Description = String.Format("{0} {1}", If(Not serviceRequestTemplate?.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return serviceRequestTemplate.IsValid AndAlso serviceRequestTemplate.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads IsActive from sv.ServiceActionTemplate directly instead of from the cache. If the
    ''' query yields no value, GetValueOrDefault substitutes Integer.MaxValue, which is neither 0
    ''' nor 1, so the message reads "Invalid" and the rule fails. A value of 0 reads "Inactive" and
    ''' fails; only 1 passes.
    ''' </summary>
    Public Shared Function ValidServiceActionTemplate(target As Object, e As RuleArgs) As Boolean

        Dim templateId As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), templateId) Then
            If templateId = 0 Then Return True

            Dim active = ScalarCommand.Execute(Of Integer?)("SELECT IsActive FROM [sv].[ServiceActionTemplate] WHERE ServiceActionTemplateId = @Id", "@Id", templateId)
            e.Description = String.Format("{0} {1}", If(active.GetValueOrDefault(Integer.MaxValue) = 0, "Inactive", "Invalid"), e.PropertyName.ToFriendlyName)
            Return active.GetValueOrDefault(Integer.MaxValue) = 1
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Meter lookup from the service cache with a single Active flag.
    ''' </summary>
    Public Shared Function ValidMeter(target As Object, e As RuleArgs) As Boolean

        Dim meterParsed As Integer
        If Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), meterParsed) Then
            If meterParsed = 0 Then Return True

            Dim meterObject = DetailInfoCache.GetCache.GetObject(Of Service.MeterDetailInfo)(meterParsed)
            e.Description = String.Format("{0} {1}", If(Not meterObject.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
            Return meterObject.IsValid AndAlso meterObject.Active
        Else
            e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Service-item group rule with the same structure as ValidJobGroup. The four-account
    ''' comparison depends only on a stored group and outstanding transactions, with no
    ''' posting-method condition.
    ''' </summary>
    Public Shared Function ValidServiceGroup(target As IServiceItemRules, e As RuleArgs) As Boolean

        e.Severity = RuleSeverity.Error

        If Not target.GroupDetails.IsValid Then
            e.Description = "Service group does not exist"
            Return False
        End If

        If target.IsActive AndAlso Not target.GroupDetails.Active Then
            e.Description = "Service group must be active"
            Return False
        End If

        If Not target.IsActive Then Return True

        If target.Id > 0 Then
            Dim groupIdQuery As String = String.Format("SELECT {0} FROM {1} WHERE {2} = @ServiceItemId", "ServiceGroupId", "[sv].[ServiceItem]", "ServiceItemId")
            Dim args As New Dictionary(Of String, Object)
            args.Add("@ServiceItemId", target.Id)
            Dim currentGroupId As Integer = ScalarCommand.Execute(Of Integer)(groupIdQuery, args)

            If currentGroupId > 0 AndAlso
                HasTransactionsRule.OutstandingTransactionsExist(GetType(Service.ServiceItem), target.Id) Then

                Dim currentGroup As Service.ServiceGroupDetailInfo = DetailInfoCache.GetCache.GetObject(Of Service.ServiceGroupDetailInfo)(currentGroupId)
                Dim newGroup As Service.ServiceGroupDetailInfo = target.GroupDetails

                Dim sb As New System.Text.StringBuilder

                sb.AppendLine("Changing groups will require adjusting journals for")

                Dim diffAccount As Boolean = False

                If Not currentGroup.SalesControl.Id.Equals(newGroup.SalesControl.Id) Then sb.AppendLine($"{vbTab}Sales Control") : diffAccount = True
                If Not currentGroup.PurchasesControl.Id.Equals(newGroup.PurchasesControl.Id) Then sb.AppendLine($"{vbTab}Purchases Control") : diffAccount = True
                If Not currentGroup.WorkInProgressControl.Id.Equals(newGroup.WorkInProgressControl.Id) Then sb.AppendLine($"{vbTab}Work In Progress Control") : diffAccount = True
                If Not currentGroup.ClosingWorkInProgressControl.Id.Equals(newGroup.ClosingWorkInProgressControl.Id) Then sb.AppendLine($"{vbTab}Closing Work InProgress Control") : diffAccount = True

                If diffAccount Then
                    e.Description = sb.ToString
                    e.Severity = RuleSeverity.Warning
                    Return False
                End If

            End If

        End If

        Return True

    End Function

#End Region

    ''' <summary>
    ''' Generates a warning if the reference on the transaction has been used before
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Shared Function WarnOnDuplicateReference(target As Object, e As NoDuplicateReferenceAllowedArgs) As Boolean


        ' Reads the reference, the record's Id and the ledger id named by e.LedgerId. It then
        ' looks in e.TransactionTableName for another row with the same ledger id and reference, a
        ' non-blank reference and a different transaction id. The compared column is the property
        ' name unless OverrideProperty is set. An empty reference skips the query, and a match
        ' only warns.
        Dim transId As Integer = -1
        Dim ledgerId As Integer = -1
        Dim reference As String = Convert.ToString(Utilities.CallByName(target, e.PropertyName, CallType.Get))
        ' Convert.ToInt32 turns a Nothing Id into 0, so an unsaved record excludes rows whose id
        ' column is 0.
        transId = Convert.ToInt32(Utilities.CallByName(target, "Id", CallType.Get))
        ledgerId = Convert.ToInt32(Utilities.CallByName(target, e.LedgerId.Name, CallType.Get))

        If Not String.IsNullOrEmpty(reference) Then
            'Check if it has been used in the past
            If ScalarCommand.RecordExists(String.Format("SELECT NULL
                                            FROM {0} 
                                           WHERE {1} = @LedgerId 
                                             AND {2} = @Reference 
                                             AND RTRIM({3}) <> '' 
                                             AND {4} <> @TransactionId", e.TransactionTableName, e.LedgerIdField, IIf(e.OverrideProperty Is Nothing, e.PropertyName, e.OverrideProperty), IIf(e.OverrideProperty Is Nothing, e.PropertyName, e.OverrideProperty), e.TransactionIdField), New Dictionary(Of String, Object) From {
                {"@LedgerId", ledgerId},
                {"@Reference", reference},
                {"@TransactionId", transId}
            }
            ) Then
                e.Severity = RuleSeverity.Warning
                e.Description = String.Format("The reference used on the {0} for this {1} has been used before", e.TransactionDescription, e.LedgerDescription)
                Return False
            End If
        End If

        Return True


    End Function

    ''' <summary>
    ''' Ensures the default text is not used as the transaction number when automatic numbering does not apply.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckUseOfDefaultText(ByVal target As Object,
                                                 ByVal e As NoDuplicatesAllowedArgs) As Boolean

        ' Calls CheckDefaultText twice. With auto numbering on for the type, a value equal to the
        ' default text is expected and passes at once. With auto numbering off, the same value
        ' fails, and any other text passes. The type is e.TransType when given, otherwise the
        ' target's runtime type.
        Dim transText As String = Utilities.CallByName(target, e.PropertyName, CallType.Get)

        If CheckDefaultText(IIf(e.TransType Is Nothing, target.GetType, e.TransType), transText, True) Then
            Return True
        ElseIf CheckDefaultText(IIf(e.TransType Is Nothing, target.GetType, e.TransType), transText) Then
            e.Description = String.Format("It is not allowed to use the default text - {0}", TransactionAutoNumber.GetDefaultText)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Checks whether the default text is in use if ((manual = true and automaticnumbering = true) or (manual = false))
    ''' </summary>
    ''' <param name="transType"></param>
    ''' <param name="transfield"></param>
    ''' <param name="AutomaticNumbering"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function CheckDefaultText(ByVal transType As Type, ByVal transfield As String, Optional ByVal AutomaticNumbering As Boolean = False) As Boolean

        ' StocktakeWizard shares Stocktake's numbering settings, and Opportunity and Lead both use
        ' the "Sale" setting. Every other type uses its class name as the key.
        If transType Is GetType(Inventory.Transaction.StocktakeWizard) Then transType = GetType(Inventory.Transaction.Stocktake)

        Dim transName As String
        transName = If(transType Is GetType(ContactManagement.Opportunity) OrElse transType Is GetType(ContactManagement.Lead), "Sale", transType.Name.ToString)

        ' The flag picks which state is tested: True asks whether auto numbering is on, False
        ' whether it is off. The comparison with the default text ignores case.
        If If(AutomaticNumbering, TransactionAutoNumber.UseAutoGenerator(transName), Not TransactionAutoNumber.UseAutoGenerator(transName)) AndAlso
            String.Compare(transfield, TransactionAutoNumber.GetDefaultText, True) = 0 Then

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Ensures the particular property does not have duplicates.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function NoDuplicatesAllowed(ByVal target As Object,
                                               ByVal e As NoDuplicatesAllowedArgs) As Boolean

        ' Sends the table, field, identifier column, this record's Id and the property value to
        ' DuplicateExistsCommand through the data portal. The record's own row is excluded only
        ' when no TransType is set and an identifier column is named. With a TransType, any
        ' matching row counts, including the record's own.
        Dim Id As Integer = Utilities.CallByName(target, "Id", CallType.Get)
        Dim propertyValue As String = Utilities.CallByName(target, e.PropertyName, CallType.Get)
        Dim res = Csla.DataPortal.Execute(Of DuplicateExistsCommand)(New DuplicateExistsCommand(e.TableName, e.FieldName, propertyValue, e.IdentifierName, Id, e.TransType))

        If res.Exists Then
            e.Description = "A record with this value already exists"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Ensures the particular property does not have duplicates.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function NoDuplicateAutoTransactionNumberAllowed(ByVal target As Csla.Core.BusinessBase,
                                               ByVal e As NoAutoNumberDuplicatesAllowedArgs) As Boolean

        ' Three cases in order. A new record with automatic numbering must hold the default text,
        ' compared ignoring case, and is not checked for duplicates. A record without automatic
        ' numbering may not use the default text. Anything else, including saved records with
        ' automatic numbering, goes to the duplicate search.
        Dim propertyValue As String = Utilities.CallByName(target, e.PropertyName, CallType.Get)
        Dim automaticValue As Boolean = Utilities.CallByName(target, e.IsAutomaticPropertyName, CallType.Get)

        If target.IsNew AndAlso automaticValue Then
            e.Description = String.Format("If automatic numbering is turned on then it must be {0}", TransactionAutoNumber.GetDefaultText)
            Return propertyValue.Equals(TransactionAutoNumber.GetDefaultText, StringComparison.CurrentCultureIgnoreCase)
        ElseIf Not automaticValue AndAlso propertyValue.Equals(TransactionAutoNumber.GetDefaultText, StringComparison.CurrentCultureIgnoreCase) Then
            e.Description = String.Format("It is not allowed to use the default text - {0}", TransactionAutoNumber.GetDefaultText)
            Return False
        Else
            ' The id read from IdPropertyName, when one is configured, keeps the record's own row
            ' out of the search; otherwise 0 is sent.
            Dim id As Integer = 0 'new object assuming
            If Not String.IsNullOrWhiteSpace(e.IdPropertyName) Then
                id = Utilities.CallByName(target, e.IdPropertyName, CallType.Get)
            End If
            Dim res = Csla.DataPortal.Execute(Of DuplicateExistsCommand)(New DuplicateExistsCommand(e.TableName, e.FieldName, propertyValue, e.IdentifierName, id, e.TransType))

            If res.Exists Then
                e.Description = "A record with this value already exists"
                Return False
            End If

            Return True
        End If

    End Function

#Region " EventArg "

    ''' <summary>
    ''' Flags read by ValidGeneralLedgerAccount. All default to False, so a bare instance lets 0
    ''' through and only requires a nonzero account to be valid and active.
    ''' </summary>
    Public Class ValidGeneralLedgerAccountArgs
        Inherits RuleArgs

        Public Property RequireAllowSales As Boolean = False
        Public Property RequireAllowJobs As Boolean = False
        Public Property RequireAllowService As Boolean = False
        Public Property RequireAllowJournals As Boolean = False
        Public Property RequireAllowPurchases As Boolean = False
        Public Property RequireAllowAutomaticPostings As Boolean = False
        Public Property RequireProfitAndLossAccount As Boolean = False
        Public Property RequireBalanceSheetAccount As Boolean = False
        Public Property RequireAccount As Boolean = False

        Public Sub New(propertyInfo As Csla.Core.IPropertyInfo)
            MyBase.New(propertyInfo)
        End Sub

        Public Sub New(propertyName As String)
            MyBase.New(propertyName)
        End Sub

    End Class

    ''' <summary>
    ''' Configuration for WarnOnDuplicateReference. The table and column names are placed into its
    ''' SQL text as they are, so they must name real tables and columns. Only the ledger id,
    ''' reference and transaction id travel as parameters.
    ''' </summary>
    Public Class NoDuplicateReferenceAllowedArgs
        Inherits RuleArgs

        ''' <summary>
        ''' Table name of the particular Transaction: Ex- "inv]"
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property TransactionTableName As String
            Get
                Return _TransactionTableName
            End Get
        End Property

        ''' <summary>
        ''' FieldName of the "Reference" column
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ReferenceFieldName As String
            Get
                Return _ReferenceFieldName
            End Get
        End Property

        ''' <summary>
        ''' Field Name of the Id. Ex InvoiceId
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property TransactionIdField As String
            Get
                Return _TransactionIdField
            End Get
        End Property

        ''' <summary>
        ''' Id of the particular Section or Account 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LedgerIdField As String
            Get
                Return _LedgerIdField
            End Get
        End Property

        ''' <summary>
        ''' Id of the particular Section or Account field
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LedgerIdValue As Integer
            Get
                Return _LedgerIdValue
            End Get
        End Property

        Public ReadOnly Property TransactionDescription As String
            Get
                Return _TransactionDescription
            End Get
        End Property

        Public ReadOnly Property LedgerDescription As String
            Get
                Return _LedgerDescription
            End Get
        End Property

        Public ReadOnly Property LedgerId As Csla.Core.IPropertyInfo
            Get
                Return _ledgerIdProperty
            End Get
        End Property

        ''' <summary>
        ''' When set, names the column compared with the reference instead of the property name.
        ''' </summary>
        Public ReadOnly Property OverrideProperty As String
            Get
                Return _OverrideProperty
            End Get
        End Property

        Private _TransactionTableName As String

        Private _ReferenceFieldName As String

        Private _TransactionIdField As String

        Private _LedgerIdField As String

        Private _LedgerIdValue As Integer

        Private _TransactionDescription As String

        Private _LedgerDescription As String

        Private _ledgerIdProperty As Csla.Core.IPropertyInfo

        Private _OverrideProperty As String

        ''' <summary>
        ''' Has to be a string because TABs are not allowed on Attribute
        ''' </summary>
        ''' <param name="transactionTableName">Table name of the particular Transaction: Ex- "cr].[InvoiceHeader"</param>
        ''' <param name="transactionIdField">Field Name of the Id. Ex InvoiceId</param>
        ''' <param name="ledgerIdField">Id of the particular Section or Account field</param>
        ''' <param name="referenceFieldName">FieldName of the "Reference" column</param>
        ''' <param name="transactionDescription">Name of the particular Transaction: Ex- "Invoice"</param>
        ''' <param name="ledgerIdInfo">property of the ID of the particular Section or Account.</param>
        ''' <param name="overrideProperty"></param>
        ''' <remarks></remarks>
        Public Sub New(propertyInfo As Csla.Core.IPropertyInfo, ledgerIdInfo As Csla.Core.IPropertyInfo, transactionTableName As String, transactionIdField As String, ledgerIdField As String, referenceFieldName As String, transactionDescription As String, Optional overrideProperty As String = Nothing)

            MyBase.New(propertyInfo)

            _ledgerIdProperty = ledgerIdInfo
            _TransactionTableName = transactionTableName
            _TransactionIdField = transactionIdField
            _LedgerIdField = ledgerIdField
            _ReferenceFieldName = referenceFieldName
            ' Lower-cased because it is placed mid-sentence in the warning text.
            _TransactionDescription = transactionDescription.ToLower
            ' A ledger property whose name starts with "Sales" is described as "customer"; any
            ' other is turned into its friendly name and lower-cased.
            _LedgerDescription = If(ledgerIdInfo.Name.StartsWith("Sales"), "customer", ledgerIdInfo.Name.ToFriendlyName.ToLower)
            _OverrideProperty = overrideProperty

        End Sub

    End Class

    ''' <summary>
    ''' Carries the table, field and identifier column names for DuplicateExistsCommand, plus an
    ''' optional type that CheckUseOfDefaultText uses to pick the auto-number settings.
    ''' </summary>
    Public Class NoDuplicatesAllowedArgs
        Inherits RuleArgs

        Public ReadOnly Property TableName As String
            Get
                Return _TableName
            End Get
        End Property

        Private _TableName As String

        Public ReadOnly Property FieldName As String
            Get
                Return _FieldName
            End Get
        End Property

        Private _FieldName As String

        Public ReadOnly Property IdentifierName As String
            Get
                Return _IdentifierName
            End Get
        End Property

        Private _IdentifierName As String

        Public ReadOnly Property TransType As Type
            Get
                Return _TransType
            End Get
        End Property

        Private _TransType As Type = Nothing

        Public Sub New(propertyInfo As Csla.Core.IPropertyInfo, tableName As String, fieldName As String, uniqueIdField As String, Optional transType As Type = Nothing)

            MyBase.New(propertyInfo)

            _TableName = tableName
            _FieldName = fieldName
            _IdentifierName = uniqueIdField
            _TransType = transType

        End Sub

        Public Sub New(propertyName As String, tableName As String, fieldName As String, UniqueIdField As String)

            MyBase.New(propertyName)

            _TableName = tableName
            _FieldName = fieldName
            _IdentifierName = UniqueIdField

        End Sub


        ''' <summary>
        ''' Leaves the table and column names empty and sets only the type, which is all
        ''' CheckUseOfDefaultText reads.
        ''' </summary>
        Public Sub New(propertyInfo As Csla.Core.IPropertyInfo, transType As Type)

            MyBase.New(propertyInfo)

            _TransType = transType

        End Sub
    End Class

    ''' <summary>
    ''' Adds the names of the target's automatic-numbering flag property and, optionally, its id
    ''' property, both read by NoDuplicateAutoTransactionNumberAllowed.
    ''' </summary>
    Public Class NoAutoNumberDuplicatesAllowedArgs
        Inherits NoDuplicatesAllowedArgs

        Private _IsAutomaticPropertyName As String

        Public ReadOnly Property IsAutomaticPropertyName() As String
            Get
                Return _IsAutomaticPropertyName
            End Get
        End Property

        Private _IdPropertyName As String

        Public ReadOnly Property IdPropertyName() As String
            Get
                Return _IdPropertyName
            End Get
        End Property

        Public Sub New(propertyInfo As Csla.Core.IPropertyInfo, idPropertyName As String, isAutomaticPropertyName As String, tableName As String, fieldName As String, uniqueIdField As String, Optional transType As Type = Nothing)

            MyBase.New(propertyInfo, tableName, fieldName, uniqueIdField, transType)

            _IsAutomaticPropertyName = isAutomaticPropertyName
            _IdPropertyName = idPropertyName

        End Sub

        Public Sub New(propertyInfo As Csla.Core.IPropertyInfo, isAutomaticPropertyName As String, tableName As String,
                      fieldName As String)

            ' String.Empty as the identifier column means DuplicateExistsCommand adds no id
            ' exclusion.
            MyBase.New(propertyInfo, tableName, fieldName, String.Empty)

            _IsAutomaticPropertyName = isAutomaticPropertyName
            ' Args built by this constructor end up with no IdPropertyName, so
            ' NoDuplicateAutoTransactionNumberAllowed sends id 0.
            _IdPropertyName = IdPropertyName

        End Sub


    End Class

#End Region

End Class

End Namespace
