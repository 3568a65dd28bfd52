' Holds a CSLA editable business object that describes how documents of one transaction type are
' printed, emailed or exported. It stores the printer, paper bin, copies, export format, archiving
' and visibility. Property changes run validation rules that keep related fields consistent: print
' output forces PDF, a non-PDF format clears archiving, and choosing a printer loads its paper
' bins. CanWriteProperty locks fields that do not apply to the current output. Objects are created
' through NewObject or fetched by id or description. A save updates the child report template list
' and calls one merge stored procedure inside a transaction scope.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Common
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient
Imports Csla
Imports System.Drawing.Printing
Imports Csla.Data
Imports Csla.Validation
Imports System.Transactions

Namespace Common.Transaction.Printing

''' <summary>
''' Serializable so the CSLA data portal can move instances between client and server.
''' </summary>
<Serializable()>
Public Class TransactionTemplate
    Inherits CalvefenBusinessBase(Of TransactionTemplate)
    Implements ILockableObject

    ''' <summary>
    ''' The string that represents to use the default printer
    ''' </summary>
    ''' <remarks></remarks>
    Public Const DEFAULT_PRINTER As String = "[Use Default Printer]"

#Region " Business Methods "
#Region " Property Definitions "

    ''' <summary>
    ''' Read-only. DataPortal_Create assigns it from GetNextId, and DoInsertUpdate replaces it with
    ''' the id the merge procedure returns on the first save.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Int32
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Besides being required and at most 50 characters, CheckUniqueDescription makes it unique
    ''' among templates of the same transaction type.
    ''' </summary>
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    <Required()> _
    <StringLength(50)> _
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds either a printer name passed to PrinterSettings.PrinterName or the DEFAULT_PRINTER
    ''' marker. PrinterChanged reacts to each change.
    ''' </summary>
    Private Shared ReadOnly _PrinterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Printer)
    <StringLength(255)> _
    Public Property Printer() As String
        Get
            Return GetProperty(_PrinterProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_PrinterProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the SourceName of one of the printer's paper sources. CanWriteProperty makes it
    ''' editable only when the printer reports more than one source and is not the default marker.
    ''' </summary>
    Private Shared ReadOnly _PaperBinProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PaperBin)
    <StringLength(255)> _
    Public Property PaperBin() As String
        Get
            Return GetProperty(_PaperBinProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_PaperBinProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The Range attribute accepts 1 to 100 inclusive. The field is locked for Email and
    ''' EmailPreview output.
    ''' </summary>
    Private Shared ReadOnly _CopiesProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Copies)
    <Range(1, 100)> _
    Public Property [Copies]() As Int32
        Get
            Return GetProperty(_CopiesProperty)
        End Get
        Set(ByVal value As Int32)
            SetProperty(_CopiesProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ActiveProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ExportFormatProperty As PropertyInfo(Of TransactionPrintExportFormat) = RegisterProperty(Of TransactionPrintExportFormat)(Function(c) c.ExportFormat)
    <Required()> _
    Public Property ExportFormat() As TransactionPrintExportFormat
        Get
            Return GetProperty(_ExportFormatProperty)
        End Get
        Set(ByVal value As TransactionPrintExportFormat)
            SetProperty(_ExportFormatProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ArchiveProperty As PropertyInfo(Of TransactionPrintArchiveDocument) = RegisterProperty(Of TransactionPrintArchiveDocument)(Function(c) c.Archive)
    Public Property Archive() As TransactionPrintArchiveDocument
        Get
            ' In cloud mode the getter reports None whatever is stored. As a result DoInsertUpdate
            ' saves None and ArchiveChanged returns early without its database checks.
            If UserDefaultManager.CloudMode Then
                Return TransactionPrintArchiveDocument.None
            Else
                Return GetProperty(_ArchiveProperty)
            End If
        End Get
        Set(ByVal value As TransactionPrintArchiveDocument)
            SetProperty(_ArchiveProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _OutputMethodProperty As PropertyInfo(Of TransactionPrintOutputMethod) = RegisterProperty(Of TransactionPrintOutputMethod)(Function(c) c.OutputMethod)
    Public Property OutputMethod() As TransactionPrintOutputMethod
        Get
            Return GetProperty(_OutputMethodProperty)
        End Get
        Set(ByVal value As TransactionPrintOutputMethod)
            SetProperty(_OutputMethodProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _VisibilityProperty As PropertyInfo(Of TransactionPrintVisibility) = RegisterProperty(Of TransactionPrintVisibility)(Function(c) c.Visibility)
    Public Property Visibility() As TransactionPrintVisibility
        Get
            Return GetProperty(_VisibilityProperty)
        End Get
        Set(ByVal value As TransactionPrintVisibility)
            SetProperty(_VisibilityProperty, value)
        End Set
    End Property

    Public ReadOnly Property ReportTemplateId() As Integer
        Get
            If AvailableReportTemplateList Is Nothing OrElse AvailableReportTemplateList.Count = 0 Then
                Return 0
            Else
                Return AvailableReportTemplateList.GetSelected.Id
            End If
        End Get
    End Property

    ''' <summary>
    ''' Set only by DataPortal_Create or DataPortal_Fetch. It scopes the description uniqueness
    ''' check, the archive checks and the report template list.
    ''' </summary>
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
    Public ReadOnly Property TransactionType() As TransactionType
        Get
            Return GetProperty(_TransactionTypeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Child list loaded with the transaction type, the selected report template id (0 for a new
    ''' template) and this template's Id. FieldManager.UpdateChildren saves it with the parent.
    ''' </summary>
    Private Shared ReadOnly _AvailableReportTemplateListProperty As PropertyInfo(Of ReportTemplateList) = RegisterProperty(Of ReportTemplateList)(Function(c) c.AvailableReportTemplateList)
    Public ReadOnly Property AvailableReportTemplateList() As ReportTemplateList
        Get
            Return GetProperty(_AvailableReportTemplateListProperty)
        End Get
    End Property

    Private Shared ReadOnly _AllowOverRideProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowOverRide)
    Public Property AllowOverRide() As Boolean
        Get
            Return GetProperty(_AllowOverRideProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_AllowOverRideProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Cached count of paper sources on the current printer. It starts as Nothing and is computed
    ''' on first read; PrinterChanged overwrites it directly.
    ''' </summary>
    Private Shared ReadOnly _PaperBinCountProperty As PropertyInfo(Of Nullable(Of Integer)) = RegisterProperty(Of Nullable(Of Integer))(Function(c) CType(c.PaperBinCount, Nullable(Of Integer)))
    Private ReadOnly Property PaperBinCount() As Nullable(Of Integer)
        Get
            ' Lazy load: queries PrinterSettings only once. For example, a printer with three
            ' trays caches 3, which makes PaperBin editable and required.
            If ReadProperty(_PaperBinCountProperty) Is Nothing Then
                Dim printerSettings As New PrinterSettings
                printerSettings.PrinterName = Printer
                LoadProperty(_PaperBinCountProperty, printerSettings.PaperSources.Count)
            End If
            Return GetProperty(_PaperBinCountProperty)
        End Get
    End Property

#End Region

#Region " Authorization "

    ''' <summary>
    ''' Returns True for every transaction type, so the permission check in NewObject passes in this
    ''' code.
    ''' </summary>
    Public Shared Function CanAdd(ByVal transactionType As TransactionType) As Boolean
        Return True
    End Function

    Public Shared Function CanEdit(ByVal transactionType As TransactionType) As Boolean
        Return True
    End Function

    Public Shared Function CanDelete(ByVal transactionType As TransactionType) As Boolean
        Return True
    End Function

    Public Shared Function CanAccess(ByVal transactionType As TransactionType) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Checks run in order and the first match decides. For Email or EmailPreview output, Printer,
    ''' PaperBin and Copies are locked and everything else goes straight to the base class, so the
    ''' later PaperBin, Archive and ExportFormat checks never apply to email output.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        If OutputMethod = TransactionPrintOutputMethod.Email OrElse OutputMethod = TransactionPrintOutputMethod.EmailPreview Then
            If propertyName.Equals(_PrinterProperty.Name) OrElse
               propertyName.Equals(_PaperBinProperty.Name) OrElse
               propertyName.Equals(_CopiesProperty.Name) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End If

        ' With the default printer marker no specific tray can be chosen, so PaperBin is locked.
        If propertyName.Equals(_PaperBinProperty.Name) AndAlso Me.Printer = DEFAULT_PRINTER Then
            Return False
        End If
        If propertyName.Equals(_PaperBinProperty.Name) Then
            ' Reading PaperBinCount may trigger the PrinterSettings lookup. A count of 0, 1 or
            ' Nothing locks the field. Example: a one-tray printer returns 1, so the field is
            ' locked.
            If Me.PaperBinCount.GetValueOrDefault() <= 1 Then
                Return False
            End If
        End If

        ' Archive is editable only when the export format is PDF, matching ExportFormatChanged,
        ' which clears Archive for other formats.
        If propertyName.Equals(_ArchiveProperty.Name) Then
            Return Me.ExportFormat = TransactionPrintExportFormat.PDF
        End If

        If propertyName.Equals(_ExportFormatProperty.Name) Then
            ' Print and PrintPreview output locks ExportFormat, because OutputMethodChanged
            ' already forces it to PDF for those methods.
            Return OutputMethod <> TransactionPrintOutputMethod.Print AndAlso OutputMethod <> TransactionPrintOutputMethod.PrintPreview

        End If

        Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Business Rules "

    ''' <summary>
    ''' Each rule runs when its property is set through SetProperty. Rules that change other fields
    ''' use LoadProperty, which does not start those fields' rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ValidationRules.AddRule(Of TransactionTemplate)(AddressOf CheckUniqueDescription, _DescriptionProperty)
        ValidationRules.AddRule(Of TransactionTemplate)(AddressOf PaperBinRequired, _PaperBinProperty)
        ValidationRules.AddRule(Of TransactionTemplate)(AddressOf PrinterOptionRequired, _PrinterProperty)
        ' Priority 1 makes PrinterChanged run after PrinterOptionRequired, which has the default
        ' priority, so the required check sees the printer value before it is adjusted.
        ValidationRules.AddRule(Of TransactionTemplate)(AddressOf PrinterChanged, _PrinterProperty, 1)

        ValidationRules.AddRule(Of TransactionTemplate)(AddressOf ArchiveChanged, _ArchiveProperty)
        ValidationRules.AddRule(Of TransactionTemplate)(AddressOf ArchiveChanged, _ArchiveProperty)
        ' Runs alongside ArchiveChanged on Archive changes and adds the check on which transaction
        ' types may use ArchiveLatest.
        ValidationRules.AddRule(Of TransactionTemplate)(AddressOf ValidArchiveSetting, _ArchiveProperty)
        ValidationRules.AddRule(Of TransactionTemplate)(AddressOf ExportFormatChanged, _ExportFormatProperty)
        ValidationRules.AddRule(Of TransactionTemplate)(AddressOf OutputMethodChanged, _OutputMethodProperty)
    End Sub

    ''' <summary>
    ''' Only adjusts state and never breaks. Any format other than PDF resets Archive to None
    ''' through LoadProperty, so the archive rules do not run for that reset.
    ''' </summary>
    Private Shared Function ExportFormatChanged(ByVal target As TransactionTemplate, ByVal e As RuleArgs) As Boolean
        If target.ExportFormat <> TransactionPrintExportFormat.PDF Then
            target.LoadProperty(_ArchiveProperty, TransactionPrintArchiveDocument.None)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Print and PrintPreview always produce PDF, so ExportFormat is forced to PDF here. Because
    ''' LoadProperty is used, ExportFormatChanged is not triggered and Archive keeps its value.
    ''' </summary>
    Private Shared Function OutputMethodChanged(ByVal target As TransactionTemplate, ByVal e As RuleArgs) As Boolean
        If target.OutputMethod = TransactionPrintOutputMethod.Print OrElse target.OutputMethod = TransactionPrintOutputMethod.PrintPreview Then
            target.LoadProperty(_ExportFormatProperty, TransactionPrintExportFormat.PDF)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Any archiving implies PDF output, so ExportFormat is forced to PDF first. The rule then
    ''' checks other templates of the same transaction type (excluding this Id). ArchiveLatest is
    ''' refused if any other template archives at all. Archive is refused if another template uses
    ''' ArchiveLatest. Example: another template of the type has Archive, so setting this one to
    ''' ArchiveLatest finds that row and fails.
    ''' </summary>
    Private Shared Function ArchiveChanged(ByVal target As TransactionTemplate, ByVal e As RuleArgs) As Boolean
        If target.Archive = TransactionPrintArchiveDocument.None Then
            Return True
        End If

        target.LoadProperty(_ExportFormatProperty, TransactionPrintExportFormat.PDF)

        If target.Archive = TransactionPrintArchiveDocument.ArchiveLatest Then
            ' The enum values and the Id are formatted into the SQL as integers. The query looks
            ' for another template of the type whose archive method is not None.
            If ScalarCommand.RecordExists( _
                String.Format("SELECT NULL FROM {0} WHERE {1} = {2} AND {3} <> {4} And {5} <> {6}", _
                              "[cm].[TransactionTemplate]", "TransactionTypeId", Convert.ToInt32(target.TransactionType), "TransactionTemplateId", target.Id, "ArchiveMethodId", Convert.ToInt32(TransactionPrintArchiveDocument.None))) Then
                e.Description = String.Format("Archive option cannot be set to '{0}' - all other documents must be set to '{1}' for this transaction type.", TransactionPrintArchiveDocument.ArchiveLatest, TransactionPrintArchiveDocument.None)
                Return False
            End If

        ElseIf target.Archive = TransactionPrintArchiveDocument.Archive Then
            ' Looks for another template of the same type set to ArchiveLatest.
            If ScalarCommand.RecordExists( _
                String.Format("SELECT NULL FROM {0} WHERE {1} = {2} AND {3} <> {4} And {5} = {6}", _
                              "[cm].[TransactionTemplate]", "TransactionTypeId", Convert.ToInt32(target.TransactionType), "TransactionTemplateId", target.Id, "ArchiveMethodId", Convert.ToInt32(TransactionPrintArchiveDocument.ArchiveLatest))) Then
                e.Description = String.Format("Archive option cannot be set to '{0}' as there is another document set to '{1}' for this transaction type.", TransactionPrintArchiveDocument.Archive, TransactionPrintArchiveDocument.ArchiveLatest)
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Fails only when ArchiveLatest is chosen for a transaction type outside the list in
    ''' CanArchiveLatest.
    ''' </summary>
    Private Shared Function ValidArchiveSetting(ByVal target As TransactionTemplate, ByVal e As RuleArgs) As Boolean
        If target.Archive = TransactionPrintArchiveDocument.ArchiveLatest And Not target.CanArchiveLatest() Then
            e.Description = String.Format("'{0}' is not a valid archive setting for '{1}' transactions.", TransactionPrintArchiveDocument.ArchiveLatest, target.TransactionType)
            Return False
        End If

        If target.Archive <> TransactionPrintArchiveDocument.None AndAlso UserDefaultManager.CloudMode Then
            e.Description = "Archiving is valid in this environment"
        End If

        Return True
    End Function

    ''' <summary>
    ''' Only sales orders, sales quotes, purchase orders, purchase requisitions and job estimates
    ''' may use ArchiveLatest.
    ''' </summary>
    Private Function CanArchiveLatest() As Boolean
        Return TransactionType = TransactionType.SalesOrder OrElse
               TransactionType = TransactionType.SalesQuote OrElse
               TransactionType = TransactionType.PurchaseOrder OrElse
               TransactionType = TransactionType.PurchaseRequisition OrElse
               TransactionType = TransactionType.JobEstimate

    End Function

    ''' <summary>
    ''' Email output and the default printer marker need no tray. Otherwise a tray is required only
    ''' when the printer has more than one paper source. For example, a count of 2 means PaperBin
    ''' must be filled in, and 1 means it may stay empty.
    ''' </summary>
    Private Shared Function PaperBinRequired(ByVal target As TransactionTemplate, ByVal e As RuleArgs) As Boolean
        If target.OutputMethod = TransactionPrintOutputMethod.Email OrElse
               target.OutputMethod = TransactionPrintOutputMethod.EmailPreview OrElse
                target.Printer = DEFAULT_PRINTER Then
            Return True
        ElseIf (target.PaperBinCount > 1) Then
            Return CommonRules.ValueRequired(target, e)
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Email output needs no printer. The DEFAULT_PRINTER marker counts as a valid choice, so in
    ''' any other case a non-empty printer name is required.
    ''' </summary>
    Private Shared Function PrinterOptionRequired(ByVal target As TransactionTemplate, ByVal e As RuleArgs) As Boolean
        If target.OutputMethod = TransactionPrintOutputMethod.Email OrElse
               target.OutputMethod = TransactionPrintOutputMethod.EmailPreview OrElse
                target.Printer = DEFAULT_PRINTER Then
            Return True
        End If

        Return CommonRules.ValueRequired(target, e)
    End Function

    Private Shared Function PrinterChanged(ByVal target As TransactionTemplate, ByVal e As RuleArgs) As Boolean
        ' For an existing object in a bulk rule pass (RuleState set, such as the OnFetch check),
        ' this returns at once so the saved PaperBin is kept. A new object still gets its
        ' defaults.
        If target.RuleState <> ValidationRuleState.None AndAlso Not target.IsNew Then
            Return True
        End If

        If Not String.IsNullOrEmpty(target.Printer) Then
            If target.Printer = DEFAULT_PRINTER Then
                ' The default printer has no selectable tray, so the bin is cleared and the count
                ' is set to 0 to keep PaperBin locked.
                target.LoadProperty(_PaperBinProperty, "")
                target.LoadProperty(_PaperBinCountProperty, 0)
            ElseIf UserDefaultManager.CloudMode Then
                ' In cloud mode a named printer is replaced by the marker. This goes through the
                ' setter, so the Printer rules run again and reach the default-printer branch.
                target.Printer = DEFAULT_PRINTER
            Else
                Dim printerSettings As New PrinterSettings
                printerSettings.PrinterName = target.Printer

                ' For a multi-tray printer the first source is preselected and the real count is
                ' cached. A single-tray printer is treated like the default and gets an empty bin
                ' with a count of 0.
                If (printerSettings.PaperSources.Count > 1) Then
                    target.LoadProperty(_PaperBinProperty, printerSettings.PaperSources(0).SourceName)
                    target.LoadProperty(_PaperBinCountProperty, printerSettings.PaperSources.Count)
                Else
                    target.LoadProperty(_PaperBinProperty, "")
                    target.LoadProperty(_PaperBinCountProperty, 0)
                End If
                ' The LoadProperty calls above do not run PaperBin's rules, and PaperBinRequired
                ' depends on the new count, so PaperBin is rechecked here.
                target.ValidationRules.CheckRules(_PaperBinProperty)
            End If
        End If


        Return True
    End Function

    ''' <summary>
    ''' Counts templates of the same transaction type with the same description, excluding this
    ''' template's own Id, so re-saving an unchanged template does not conflict with itself.
    ''' </summary>
    Private Shared Function CheckUniqueDescription(ByVal target As TransactionTemplate, ByVal e As RuleArgs) As Boolean
        Dim parameters As New Dictionary(Of String, Object)
        parameters.Add("@TransactionTemplateId", target.Id)
        parameters.Add("@Description", target.Description)
        parameters.Add("@TransactionTypeId", Convert.ToInt32(target.TransactionType))
        If ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT({0}) FROM {1} WHERE {2} = @Description AND {0} <> @TransactionTemplateId AND {3} = @TransactionTypeId", _
                                                           "TransactionTemplateId", "[cm].[TransactionTemplate]", "Description", "TransactionTypeId"), parameters) > 0 Then
            e.Description = "There is already a transaction print template description with this description"
            Return False
        End If

        Return True
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private so that instances come only from the factory methods and the data portal.
    ''' </summary>
    Private Sub New()
        ' Prevent direct creation
    End Sub

    Public Shared Overloads Function GetObject(ByVal templateName As String) As TransactionTemplate
        ' The description lookup is not filtered by transaction type. A match is loaded through
        ' the id overload; no match throws DoesNotExistException.
        Dim templateId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1} WHERE {2} = @TemplateName", "TransactionTemplateId", "[cm].[TransactionTemplate]", "Description"), "@TemplateName", templateName)
        If templateId.HasValue Then
            Return GetObject(templateId.Value)
        Else
            Throw New DoesNotExistException(GetType(TransactionTemplate))
        End If
    End Function

    ''' <summary>
    ''' Builds a new template for one transaction type. The permission check runs first, then the
    ''' data portal calls DataPortal_Create with the type as criteria.
    ''' </summary>
    Public Shared Function NewObject(ByVal transactionType As TransactionType) As TransactionTemplate
        If Not CanAdd(transactionType) Then
            Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(TransactionTemplate).Name))
        End If

        Return DataPortal.Create(Of TransactionTemplate)(New SingleCriteria(Of TransactionTemplate, TransactionType)(transactionType))

    End Function

    ''' <summary>
    ''' RunLocal keeps creation on the client without a server round trip. Defaults: PDF export,
    ''' company visibility, print output, active, no archiving, one copy, overrides allowed and the
    ''' default printer.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As SingleCriteria(Of TransactionTemplate, TransactionType))
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_TransactionTypeProperty, criteria.Value)
        LoadProperty(_ExportFormatProperty, TransactionPrintExportFormat.PDF)
        LoadProperty(_VisibilityProperty, TransactionPrintVisibility.Company)
        LoadProperty(_OutputMethodProperty, TransactionPrintOutputMethod.Print)
        LoadProperty(_ActiveProperty, True)
        LoadProperty(_ArchiveProperty, TransactionPrintArchiveDocument.None)
        LoadProperty(_CopiesProperty, 1)
        LoadProperty(_AllowOverRideProperty, True)
        LoadProperty(_PrinterProperty, DEFAULT_PRINTER)
        ' Loaded after Id and TransactionType because GetList uses both. The value 0 means no
        ' report template is selected yet.
        LoadProperty(_AvailableReportTemplateListProperty, ReportTemplateList.GetList(Me.TransactionType, 0, Me.Id))

        ' Runs all rules once so a new object starts with its broken rules, such as the empty
        ' Description, already known. PrinterChanged still runs here because the object is new.
        CheckRules(ValidationRuleState.OnFetch)
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Loads one template by id and throws DoesNotExistException when no row matches. Integer
    ''' columns are converted to their enums through LoadPropertyConvert.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TransactionTemplate, Integer))
        Using conn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' Create and execute the command 
            Using cmd = conn.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @TransactionTemplateId", _
                                                "[cm].[TransactionTemplate]", "TransactionTemplateId")
                cmd.Parameters.AddWithValue("@TransactionTemplateId", criteria.Value)

                Using oReader As New ExtendedSafeDataReader(cmd.ExecuteReader())
                    If Not oReader.Read() Then
                        Throw New DoesNotExistException(GetType(TransactionTemplate))
                    End If

                    LoadProperty(_IdProperty, oReader.GetInteger("TransactionTemplateId"))
                    LoadProperty(_DescriptionProperty, oReader.GetString("Description"))
                    LoadProperty(_ActiveProperty, oReader.GetBoolean("IsActive"))
                    LoadProperty(_ArchiveProperty, oReader.GetEnum(Of TransactionPrintArchiveDocument)("ArchiveMethodId"))
                    LoadPropertyConvert(Of Enumerations.TransactionType, Int32)(_TransactionTypeProperty, oReader.GetInteger("TransactionTypeId"))
                    LoadPropertyConvert(Of TransactionPrintExportFormat, Int32)(_ExportFormatProperty, oReader.GetInteger("ExportFormat"))
                    LoadPropertyConvert(Of TransactionPrintVisibility, Int32)(_VisibilityProperty, oReader.GetInteger("Visibility"))
                    LoadPropertyConvert(Of TransactionPrintOutputMethod, Int32)(_OutputMethodProperty, oReader.GetInteger("OutputMethod"))
                    LoadProperty(_CopiesProperty, oReader.GetInteger("Copies"))
                    LoadProperty(_PrinterProperty, oReader.GetString("Printer"))
                    LoadProperty(_PaperBinProperty, oReader.GetString("PaperBin"))
                    ' Needs TransactionType and Id to be loaded first, and passes the stored
                    ' ReportTemplateId so the list can mark the saved selection.
                    LoadProperty(_AvailableReportTemplateListProperty, ReportTemplateList.GetList(Me.TransactionType, oReader.GetInteger("ReportTemplateId"), Me.Id))
                    LoadProperty(_AllowOverRideProperty, oReader.GetBoolean("AllowOverRide"))

                    ' The audit fields are plain fields, not registered properties, so they are
                    ' assigned directly.
                    _CreatedBy = oReader.GetString("CreatedBy")
                    _CreationDateTime = oReader.GetDateTime("CreatedOn")
                    _LastModifiedBy = oReader.GetString("LastModifiedBy")
                    _LastModifiedDateTime = oReader.GetDateTime("LastModifiedOn")
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The TransactionScope makes the child list save and the merge call commit or roll back
    ''' together.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()
        DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of TransactionTemplate, Integer))
        Using conn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' Create and execute the command 
            Using cmd = conn.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cm].[deleteTransactionTemplate]"
                cmd.Parameters.AddWithValue("@TransactionTemplateId", criteria.Value)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate()
        Using conn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = conn.Connection.CreateCommand
                'This fieldmanager will save any ReportTemplates to this parent
                FieldManager.UpdateChildren()

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cm].[mergeTransactionTemplate]"
                ' InputOutput: sends the current Id and receives the id the procedure stores,
                ' which matters for new templates.
                Dim paramId = cmd.Parameters.AddWithValue("@TransactionTemplateId", Me.Id)
                paramId.Direction = ParameterDirection.InputOutput

                ' Sends the local time and reads back the value the procedure actually stores as
                ' the modification time.
                Dim paramModDate = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                paramModDate.Direction = ParameterDirection.InputOutput

                cmd.Parameters.AddWithValue("@Description", Me.Description)
                cmd.Parameters.AddWithValue("@IsActive", Me.Active)
                ' Uses the Archive getter, so cloud mode always saves None.
                cmd.Parameters.AddWithValue("@ArchiveMethodId", Me.Archive)
                cmd.Parameters.AddWithValue("@TransactionTypeId", Convert.ToInt32(Me.TransactionType))
                cmd.Parameters.AddWithValue("@OutputMethod", Convert.ToInt32(Me.OutputMethod))
                cmd.Parameters.AddWithValue("@Visibility", Convert.ToInt32(Me.Visibility))
                cmd.Parameters.AddWithValue("@Copies", Me.Copies)
                cmd.Parameters.AddWithValue("@Printer", Me.Printer)
                cmd.Parameters.AddWithValue("@PaperBin", Me.PaperBin)
                cmd.Parameters.AddWithValue("@AllowOverRide", Me.AllowOverRide)
                cmd.Parameters.AddWithValue("@ExportFormat", Me.ExportFormat)

                ' Sent only when a report template is selected, because 0 means none.
                If Me.ReportTemplateId > 0 Then
                    cmd.Parameters.AddWithValue("@ReportTemplateId", Me.ReportTemplateId)
                End If

                ' A user id is sent only for user-visible templates and ties the template to the
                ' current user.
                If Me.Visibility = TransactionPrintVisibility.User Then
                    cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal().UserId)
                End If

                cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                cmd.ExecuteNonQuery()

                ' IsNew is still True here because CSLA marks the object old only after the insert
                ' returns. The returned id replaces the temporary one.
                If Me.IsNew Then
                    LoadProperty(_IdProperty, DirectCast(paramId.Value, Integer))

                    ' Stamps the new template id on each child report template in memory.
                    AvailableReportTemplateList.ToList.ForEach(Sub(obj)
                                                                   obj.TransactionTemplateId = Me.Id
                                                               End Sub)
                End If

                _LastModifiedDateTime = DirectCast(paramModDate.Value, Date)
                _LastModifiedBy = Principal.CurrentPrincipal().UserName

                ' On the first save the creation audit fields copy the modification values just
                ' read back.
                If Me.IsNew Then
                    _CreationDateTime = _LastModifiedDateTime
                    _CreatedBy = _LastModifiedBy
                End If
            End Using
        End Using
    End Sub

#End Region

#End Region

#Region "ILockable Object"
    ''' <summary>
    ''' Exposes Description and Id to the locking interface under private names so they don't clash
    ''' with the public members.
    ''' </summary>
    Private ReadOnly Property ILockableDescription() As String Implements ILockableObject.Description
        Get
            Return Me.Description
        End Get
    End Property

    Private ReadOnly Property ILockableObjectId() As Integer Implements ILockableObject.Id
        Get
            Return Me.Id
        End Get
    End Property
#End Region

End Class

End Namespace
