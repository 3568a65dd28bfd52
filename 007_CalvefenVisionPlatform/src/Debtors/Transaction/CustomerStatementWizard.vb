' Holds the criteria and print options for a customer statement run: GetObject creates it through
' the data portal with default values, and the caller then edits it. Every property is a CSLA
' managed field. Changing any property except the source list clears the cached
' CustomerStatementWizardInfoList, so BuildCustomerStatementWizardList must run after the last
' criteria change to get a current list. Setting Printer runs a rule that loads that printer's
' first paper source into PaperBin. ArchiveStatement is a separate shared helper that stores a
' finished statement document through a stored procedure and returns a message instead of throwing
' on data portal failure.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Reporting.Debtors.CustomerStatementListReportPlatform

Namespace Debtors.Transaction
''' <summary>
''' Marked Serializable so the data portal can copy the object between tiers; ILockableObject
''' exposes a fixed description and id.
''' </summary>
<Serializable()> _
Public Class CustomerStatementWizard
    Inherits CalvefenGeneralBusinessBase(Of CustomerStatementWizard)
    Implements ILockableObject

#Region "Business Methods"

#Region " Private Members "
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
    ''' <summary>
    ''' The second argument is the friendly name CSLA uses for this property in rule messages.
    ''' </summary>
    Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers, "Customer")
    Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups, "Group")
    Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes, "Sort Code")
    Private Shared ReadOnly _IndustriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industries, "Industry")
    Private Shared ReadOnly _TerritoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territories, "Territory")
    Private Shared ReadOnly _TradingTermsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingTerms, "Trading Term")
    Private Shared ReadOnly _AgeBalanceProperty As PropertyInfo(Of AgeBalanceDetails) = RegisterProperty(Of AgeBalanceDetails)(Function(c) c.AgeBalance)
    Private Shared ReadOnly _ShowTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowTransactions)
    ''' <summary>
    ''' The field names are crossed: _SortByProperty backs SecondarySort, and _GroupByProperty on
    ''' the next line backs SortBy.
    ''' </summary>
    Private Shared ReadOnly _SortByProperty As PropertyInfo(Of CustomerStatementReportSecondarySortBy) = RegisterProperty(Of CustomerStatementReportSecondarySortBy)(Function(c) c.SecondarySort)
    Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of CustomerStatementReportSortBy) = RegisterProperty(Of CustomerStatementReportSortBy)(Function(c) c.SortBy)
    Private Shared ReadOnly _StatementMessageProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StatementMessage)
    ''' <summary>
    ''' Backs the read-only SourceList. BuildCustomerStatementWizardList fills it, and
    ''' OnPropertyChanged sets it to Nothing whenever any other property changes.
    ''' </summary>
    Private Shared ReadOnly _CustomerStatementWizardListProperty As PropertyInfo(Of CustomerStatementWizardInfoList) = RegisterProperty(Of CustomerStatementWizardInfoList)(Function(c) c.SourceList)
    Private Shared ReadOnly _ArchiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Archive)

    Private Shared ReadOnly _PrinterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Printer)
    ''' <summary>
    ''' PaperBin is loaded by the PrinterChanged rule as well as by its own setter.
    ''' </summary>
    Private Shared ReadOnly _PaperBinProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PaperBin)
    Private Shared ReadOnly _TemplateIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TemplateId)
    Private Shared ReadOnly _IgnoreNegativeBalancesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IgnoreNegativeBalances)

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Nothing in this class loads _IdProperty, so Id keeps the Integer default of zero here.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    <Required()>
    Public Property TransactionDate As Date
        Get
            Return GetProperty(_TransactionDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_TransactionDateProperty, value)
        End Set
    End Property

    <ReportRequired()>
    Public Property Customers As String
        Get
            Return GetProperty(_CustomersProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CustomersProperty, value)
        End Set
    End Property

    <ReportRequired()>
    Public Property Groups As String
        Get
            Return GetProperty(_GroupsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_GroupsProperty, value)
        End Set
    End Property

    <ReportRequired()>
    Public Property SortCodes As String
        Get
            Return GetProperty(_SortCodesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SortCodesProperty, value)
        End Set
    End Property

    <ReportRequired()>
    Public Property Industries As String
        Get
            Return GetProperty(_IndustriesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_IndustriesProperty, value)
        End Set
    End Property

    <ReportRequired()>
    Public Property Territories As String
        Get
            Return GetProperty(_TerritoriesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_TerritoriesProperty, value)
        End Set
    End Property

    <ReportRequired()>
    Public Property TradingTerms As String
        Get
            Return GetProperty(_TradingTermsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_TradingTermsProperty, value)
        End Set
    End Property

    Public Property AgeBalance As AgeBalanceDetails
        Get
            Return GetProperty(_AgeBalanceProperty)
        End Get
        Set(ByVal value As AgeBalanceDetails)
            SetProperty(_AgeBalanceProperty, value)
        End Set
    End Property

    Public Property ShowTransactions As Boolean
        Get
            Return GetProperty(_ShowTransactionsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ShowTransactionsProperty, value)
        End Set
    End Property

    Public Property SecondarySort As CustomerStatementReportSecondarySortBy
        Get
            Return GetProperty(_SortByProperty)
        End Get
        Set(ByVal value As CustomerStatementReportSecondarySortBy)
            SetProperty(_SortByProperty, value)
        End Set
    End Property

    Public Property SortBy As CustomerStatementReportSortBy
        Get
            Return GetProperty(_GroupByProperty)
        End Get
        Set(ByVal value As CustomerStatementReportSortBy)
            SetProperty(_GroupByProperty, value)
        End Set
    End Property

    <StringLength(256)>
    Public Property StatementMessage As String
        Get
            Return GetProperty(_StatementMessageProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_StatementMessageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' There is no setter, so callers refresh the list through BuildCustomerStatementWizardList.
    ''' </summary>
    Public ReadOnly Property SourceList As CustomerStatementWizardInfoList
        Get
            Return GetProperty(_CustomerStatementWizardListProperty)
        End Get
    End Property

    Public Property Archive As Boolean
        Get
            Return GetProperty(_ArchiveProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_ArchiveProperty, value)
        End Set
    End Property

    Public Property Printer As String
        Get
            Return GetProperty(_PrinterProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_PrinterProperty, value)
        End Set
    End Property

    Public Property PaperBin As String
        Get
            Return GetProperty(_PaperBinProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_PaperBinProperty, value)
        End Set
    End Property

    Public Property TemplateId As Integer
        Get
            Return GetProperty(_TemplateIdProperty)
        End Get
        Set(value As Integer)
            SetProperty(_TemplateIdProperty, value)
        End Set
    End Property

    Public Property IgnoreNegativeBalances As Boolean
        Get
            Return GetProperty(_IgnoreNegativeBalancesProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IgnoreNegativeBalancesProperty, value)
        End Set
    End Property

#End Region

#Region " Child Change "

    ''' <summary>
    ''' Drops the cached list on every criteria change so a list built from older criteria can't be
    ''' used.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)

        MyBase.OnPropertyChanged(propertyName)

        ' The guard matters because setting the list itself raises this method with the list's
        ' name. Without it, BuildCustomerStatementWizardList would wipe the list it had just
        ' stored, and clearing the list would call this method again.
        If Not propertyName.Equals(_CustomerStatementWizardListProperty.Name) Then
            SetProperty(_CustomerStatementWizardListProperty, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Propagates child changes up to source object, setting properties that
    ''' will make the child business logic methods rerun.
    ''' </summary>
    ''' <param name="e">Event arguments.</param>
    Protected Overrides Sub OnChildChanged(ByVal e As ChildChangedEventArgs)

        MyBase.OnChildChanged(e)

        ' Edits inside the list or any of its items are reported as a change to the list property.
        ' CSLA routes that back through OnPropertyChanged with the list's name, so the guard above
        ' keeps the list while the object is still marked changed.
        If TypeOf (e.ChildObject) Is CustomerStatementWizardInfoList _
                OrElse TypeOf (e.ChildObject) Is CustomerStatementWizardInfo Then
            PropertyHasChanged(_CustomerStatementWizardListProperty.Name)
        End If

    End Sub

#End Region

#Region " Business Rule Management "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Attached to Printer, so the rule runs each time Printer is set through SetProperty.
        ValidationRules.AddRule(AddressOf PrinterChanged, _PrinterProperty)
    End Sub

    ''' <summary>
    ''' The rule always returns True, so it never flags a broken rule. It is used only for its side
    ''' effect on PaperBin.
    ''' </summary>
    Private Shared Function PrinterChanged(target As CustomerStatementWizard, e As RuleArgs) As Boolean
        ' While RuleState is non-zero, PaperBin is left exactly as it is.
        If target.RuleState <> 0 Then Return True

        ' An empty or Nothing printer name leaves the current PaperBin untouched.
        If Not String.IsNullOrEmpty(target.Printer) Then
            ' A new PrinterSettings starts on the default printer. Setting PrinterName switches
            ' it, so PaperSources then lists the trays of the chosen printer.
            Dim LoadedPrinter As New System.Drawing.Printing.PrinterSettings
            LoadedPrinter.PrinterName = target.Printer

            If LoadedPrinter.PaperSources.Count >= 1 Then
                ' LoadProperty writes the value without raising a property change, so the list
                ' cache isn't cleared a second time. For example, a printer reporting three trays
                ' gets the first tray's name, and one reporting none gets an empty string.
                target.LoadProperty(_PaperBinProperty, LoadedPrinter.PaperSources(0).SourceName)
            Else
                target.LoadProperty(_PaperBinProperty, "")
            End If
        End If

        Return True
    End Function

#End Region

#End Region

#Region " Generation Code "

    ''' <summary>
    ''' The private constructor forces creation through GetObject and the data portal.
    ''' </summary>
    Private Sub New()
        ' Require use of factory methods
    End Sub

    ''' <summary>
    ''' Throws SecurityException when CanAccess is false, with a message such as "User not
    ''' authorised to Edit a CustomerStatementWizard". Otherwise it wraps defaultTemplateId in a
    ''' SingleCriteria, which the data portal routes to the DataPortal_Create overload below.
    ''' </summary>
    Public Shared Function GetObject(ByVal defaultTemplateId As Integer) As CustomerStatementWizard

        If Not CanAccess() Then
            Throw New System.Security.SecurityException( _
                String.Format("User not authorised to {0} a {1}", "Edit", GetType(CustomerStatementWizard).Name))
        End If

        Return Csla.DataPortal.Create(Of CustomerStatementWizard)(New Csla.SingleCriteria(Of CustomerStatementWizard, Integer)(defaultTemplateId))

    End Function


#Region " Data Access  "


    ''' <summary>
    ''' Loads defaults with LoadProperty, so no change notifications or PrinterChanged rule runs
    ''' happen while they are set.
    ''' </summary>
    Private Overloads Sub DataPortal_Create(ByVal criteria As Csla.SingleCriteria(Of CustomerStatementWizard, Integer))

        ' All six filter strings start with the same "-2" value.
        LoadProperty(_CustomersProperty, "-2")
        LoadProperty(_GroupsProperty, "-2")
        LoadProperty(_SortCodesProperty, "-2")
        LoadProperty(_IndustriesProperty, "-2")
        LoadProperty(_TerritoriesProperty, "-2")
        LoadProperty(_TradingTermsProperty, "-2")
        ' The statement date defaults to the system date held by the user default manager.
        LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
        LoadProperty(_SortByProperty, CustomerStatementReportSecondarySortBy.Code)
        LoadProperty(_GroupByProperty, CustomerStatementReportSortBy.None)
        LoadProperty(_AgeBalanceProperty, AgeBalanceDetails.WithAnyBalance)
        LoadProperty(_ShowTransactionsProperty, True)
        LoadProperty(_ArchiveProperty, True)
        LoadProperty(_StatementMessageProperty, "")

        ' A new PrinterSettings points at the system default printer. If reading its name throws,
        ' Printer falls back to an empty string.
        Dim LoadedPrinter As New System.Drawing.Printing.PrinterSettings
        Try
            LoadProperty(_PrinterProperty, LoadedPrinter.PrinterName)
        Catch ex As System.Exception
            LoadProperty(_PrinterProperty, "")
        End Try

        ' Keeps the template id the caller passed to GetObject.
        LoadProperty(_TemplateIdProperty, criteria.Value)

        ' The base create runs only after every default above has been loaded.
        MyBase.DataPortal_Create()

    End Sub
#End Region

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Returns String.Empty on success. A DataPortalException becomes a message built from the
    ''' innermost exception's text, for example "Unable to store statement in database due to "
    ''' followed by that message. Any other exception type is not caught here.
    ''' </summary>
    Public Shared Function ArchiveStatement(ByVal CustomerId As Integer, ByVal StatementDate As Date, ByVal ArchiveDocument() As Byte, ByVal printed As Boolean, ByVal emailed As Boolean, ByVal emailAddress As String) As String

        Try
            ' The parameter names must match those of the [dr].[addStatementArchive] procedure.
            ' The file bytes, the printed and emailed flags, and the address are passed as given.
            ScalarCommand.ExecuteNonQuery("[dr].[addStatementArchive]", New Dictionary(Of String, Object) From {
                {"@CustomerId", CustomerId},
                {"@StatementDate", StatementDate},
                {"@FileData", ArchiveDocument},
                {"@Printed", printed},
                {"@Emailed", emailed},
                {"@EmailAddress", emailAddress}}, False)

            Return String.Empty
        Catch exception As Csla.DataPortalException
            Return String.Format("Unable to store statement in database due to {0}", exception.GetBaseException.Message)
        End Try

    End Function

#End Region

#Region "AssetProcessExtract Methods"

    ''' <summary>
    ''' Passes the whole wizard to GetList so the list is built from the current criteria. Storing
    ''' it raises a change under the list's own name, which OnPropertyChanged lets through without
    ''' clearing it. Call it after the final criteria edit, because any later edit clears the list
    ''' again.
    ''' </summary>
    Public Sub BuildCustomerStatementWizardList()

        SetProperty(_CustomerStatementWizardListProperty, CustomerStatementWizardInfoList.GetList(Me))

    End Sub

#End Region

#Region "ILockable"

    ''' <summary>
    ''' Implemented privately, so it is reachable only through the ILockableObject interface.
    ''' </summary>
    Private ReadOnly Property Description As String Implements ILockableObject.Description
        Get
            Return "Customer Statement Wizard"
        End Get
    End Property

    ''' <summary>
    ''' Every instance reports the same id of 1, so all wizards share one lock identity.
    ''' </summary>
    Private ReadOnly Property LockableId As Integer Implements ILockableObject.Id
        Get
            Return 1
        End Get
    End Property

#End Region

End Class

End Namespace
