' Holds the selection criteria and output options for a periodic service invoice run, and turns
' them into a list of candidate lines. GetObject checks access, and the data portal then calls
' DataPortal_Create, which fills in defaults and runs every validation rule once. The caller edits
' the criteria and then calls BuildServiceInvoiceRunWizardList to fill SourceList. Changing any
' property other than the list itself sets SourceList back to Nothing, so the list must be rebuilt
' after every change to the criteria. Through ILockableObject, every instance reports the same
' fixed description and Id.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Debtors.Transaction

Namespace Service.Transaction
    ''' <summary>
    ''' A serializable CSLA business object that the data portal creates and that callers get only
    ''' through GetObject, since the constructor is private.
    ''' </summary>
    <Serializable()> _
    Public Class ServiceInvoiceRunWizard
        Inherits CalvefenGeneralBusinessBase(Of ServiceInvoiceRunWizard)
        Implements ILockableObject

        ''' <summary>
        ''' The two numbering modes that DataPortal_Create picks between, depending on which auto
        ''' generator is active.
        ''' </summary>
        Public Enum TransactionNumbering
            AutomaticSalesInvoiceNumbering
            AutomaticServiceInvoicingNumbering
        End Enum

        Public Enum ConsolidationMethods
            None
            ServiceItem
            Customer
        End Enum

        ''' <summary>
        ''' Each field is a CSLA managed property; the accessors below go through GetProperty and
        ''' SetProperty, so each setter raises change notification and runs the rules attached to
        ''' that property.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of TransactionNumbering) = RegisterProperty(Of TransactionNumbering)(Function(c) c.TransactionNumber)
        Private Shared ReadOnly _IncludeMetersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeMeters)
        Private Shared ReadOnly _IncludeServiceRequestsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeServiceRequests)
        Private Shared ReadOnly _AlwaysUseInvoiceCustomerProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AlwaysUseInvoiceCustomer)
        Private Shared ReadOnly _ServiceItemsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItems)
        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        Private Shared ReadOnly _IndustriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industries)
        Private Shared ReadOnly _TerritoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territories)
        ''' <summary>
        ''' Registered under the name SourceList; OnPropertyChanged and OnChildChanged compare
        ''' against its Name to tell list changes apart from criteria changes.
        ''' </summary>
        Private Shared ReadOnly _ServiceInvoiceRunWizardListProperty As PropertyInfo(Of ServiceInvoiceRunWizardInfoList) = RegisterProperty(Of ServiceInvoiceRunWizardInfoList)(Function(c) c.SourceList)
        Private Shared ReadOnly _ConsolidationMethodProperty As PropertyInfo(Of ConsolidationMethods) = RegisterProperty(Of ConsolidationMethods)(Function(c) c.ConsolidationMethod)
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Private Shared ReadOnly _SalesRepProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRep)
        Private Shared ReadOnly _RequestTypesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.RequestTypes)
        Private Shared ReadOnly _DepartmentsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Departments)
        Private Shared ReadOnly _AreasProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Areas)
        Private Shared ReadOnly _PrioritiesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Priorities)
        Private Shared ReadOnly _StatusesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Statuses)
        Private Shared ReadOnly _PrintDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PrintDocument)
        Private Shared ReadOnly _EmailDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EmailDocument)
        Private Shared ReadOnly _ArchiveDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ArchiveDocument)
        Private Shared ReadOnly _PrinterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Printer)
        Private Shared ReadOnly _PaperBinProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PaperBin)
        Private Shared ReadOnly _TemplateIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TemplateId)
        Private Shared ReadOnly _TemplateDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TemplateDescription)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Besides Required, ValidTransactionDate and ValidTurnoverYear both run on this property;
        ''' DataPortal_Create seeds it from UserDefaultManager's SystemDate.
        ''' </summary>
        <Required()> _
        Public Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Validated by ValidTransactionNumbering, which looks at which auto generators are active
        ''' rather than at the value chosen here.
        ''' </summary>
        <Required()> _
        Public Property TransactionNumber() As TransactionNumbering
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
            Set(value As TransactionNumbering)
                SetProperty(_TransactionNumberProperty, value)
            End Set
        End Property

        Public Property IncludeMeters() As Boolean
            Get
                Return GetProperty(_IncludeMetersProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeMetersProperty, value)
            End Set
        End Property

        Public Property IncludeServiceRequests() As Boolean
            Get
                Return GetProperty(_IncludeServiceRequestsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeServiceRequestsProperty, value)
            End Set
        End Property

        Public Property AlwaysUseInvoiceCustomer() As Boolean
            Get
                Return GetProperty(_AlwaysUseInvoiceCustomerProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AlwaysUseInvoiceCustomerProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Every required string filter is seeded with "-2" in DataPortal_Create, so a new wizard
        ''' starts with a value in each one.
        ''' </summary>
        <Required()> _
        Public Property ServiceItems() As String
            Get
                Return GetProperty(_ServiceItemsProperty)
            End Get
            Set(value As String)
                SetProperty(_ServiceItemsProperty, value)
            End Set
        End Property

        <Required()> _
        Public Property Customers() As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomersProperty, value)
            End Set
        End Property

        <Required()> _
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        <Required()> _
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        <Required()> _
        Public Property Industries() As String
            Get
                Return GetProperty(_IndustriesProperty)
            End Get
            Set(value As String)
                SetProperty(_IndustriesProperty, value)
            End Set
        End Property

        <Required()> _
        Public Property Territories() As String
            Get
                Return GetProperty(_TerritoriesProperty)
            End Get
            Set(value As String)
                SetProperty(_TerritoriesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Has no public setter; it is filled only by BuildServiceInvoiceRunWizardList and reset to
        ''' Nothing by OnPropertyChanged, so callers must handle Nothing before the first build and
        ''' after any change to the criteria.
        ''' </summary>
        Public ReadOnly Property SourceList() As ServiceInvoiceRunWizardInfoList
            Get
                Return GetProperty(_ServiceInvoiceRunWizardListProperty)
            End Get
        End Property

        Public Property ConsolidationMethod() As ConsolidationMethods
            Get
                Return GetProperty(_ConsolidationMethodProperty)
            End Get
            Set(value As ConsolidationMethods)
                SetProperty(_ConsolidationMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Project, AnalysisCode and SalesRep each become mandatory only when the matching Force
        ''' flag is set; see SalesOptionRequired.
        ''' </summary>
        Public Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        Public Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        Public Property SalesRep() As Integer
            Get
                Return GetProperty(_SalesRepProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SalesRepProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' These optional filters carry no Required attribute, but DataPortal_Create still seeds
        ''' them with "-2".
        ''' </summary>
        Public Property RequestTypes() As String
            Get
                Return GetProperty(_RequestTypesProperty)
            End Get
            Set(value As String)
                SetProperty(_RequestTypesProperty, value)
            End Set
        End Property

        Public Property Departments() As String
            Get
                Return GetProperty(_DepartmentsProperty)
            End Get
            Set(value As String)
                SetProperty(_DepartmentsProperty, value)
            End Set
        End Property

        Public Property Areas() As String
            Get
                Return GetProperty(_AreasProperty)
            End Get
            Set(value As String)
                SetProperty(_AreasProperty, value)
            End Set
        End Property

        Public Property Priorities() As String
            Get
                Return GetProperty(_PrioritiesProperty)
            End Get
            Set(value As String)
                SetProperty(_PrioritiesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Locked against writes by CanWriteProperty whenever ProcessableInvoiceStatus is above
        ''' zero, so the status that DataPortal_Create loaded then stays fixed.
        ''' </summary>
        Public Property Statuses() As String
            Get
                Return GetProperty(_StatusesProperty)
            End Get
            Set(value As String)
                SetProperty(_StatusesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' DataPortal_Create sets Print and Email to True; Archive is not set there, so it keeps
        ''' the Boolean default of False.
        ''' </summary>
        <Required()> _
        Public Property PrintDocument() As Boolean
            Get
                Return GetProperty(_PrintDocumentProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_PrintDocumentProperty, value)
            End Set
        End Property

        <Required()> _
        Public Property EmailDocument() As Boolean
            Get
                Return GetProperty(_EmailDocumentProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_EmailDocumentProperty, value)
            End Set
        End Property

        <Required()> _
        Public Property ArchiveDocument() As Boolean
            Get
                Return GetProperty(_ArchiveDocumentProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ArchiveDocumentProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Starts as the name of the default printer from PrinterSettings, or an empty string if
        ''' reading it throws.
        ''' </summary>
        Public Property Printer() As String
            Get
                Return GetProperty(_PrinterProperty)
            End Get
            Set(value As String)
                SetProperty(_PrinterProperty, value)
            End Set
        End Property

        Public Property PaperBin() As String
            Get
                Return GetProperty(_PaperBinProperty)
            End Get
            Set(value As String)
                SetProperty(_PaperBinProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Starts as the defaultTemplateId passed to GetObject.
        ''' </summary>
        Public Property TemplateId() As Integer
            Get
                Return GetProperty(_TemplateIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TemplateIdProperty, value)
            End Set
        End Property

        Public Property TemplateDescription() As String
            Get
                Return GetProperty(_TemplateDescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_TemplateDescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Any change to a criterion or option invalidates the built list, so the list is dropped
        ''' and must be rebuilt.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)
            MyBase.OnPropertyChanged(propertyName)
            ' The list's own name is skipped, because SetProperty on the list raises this same
            ' event; without the check, building the list would clear it at once, and clearing it
            ' would recurse.
            If Not propertyName.Equals(_ServiceInvoiceRunWizardListProperty.Name) Then
                SetProperty(_ServiceInvoiceRunWizardListProperty, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Edits inside the list or one of its rows are reported as a change to the list property,
        ''' which OnPropertyChanged skips, so the list survives changes to its own rows.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is ServiceInvoiceRunWizardInfoList OrElse TypeOf e.ChildObject Is ServiceInvoiceRunWizardInfo Then
                PropertyHasChanged(_ServiceInvoiceRunWizardListProperty.Name)
            End If
        End Sub

        ''' <summary>
        ''' Statuses is read-only while ProcessableInvoiceStatus is above zero; for example, with a
        ''' setting of 5, Statuses was loaded as "5" and cannot be changed. Every other property
        ''' falls back to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_StatusesProperty.Name) AndAlso DefaultManager.GetManager().SV.ProcessableInvoiceStatus > 0 Then
                CanWriteProperty = False
            Else
                CanWriteProperty = MyBase.CanWriteProperty(propertyName)
            End If

            Return CanWriteProperty
        End Function

        ''' <summary>
        ''' The base rules are added first, then the date, numbering and sales-option rules;
        ''' SalesOptionRequired is registered once per property and branches on e.PropertyName.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of ServiceInvoiceRunWizard)(AddressOf CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of ServiceInvoiceRunWizard)(AddressOf CommonRules.ValidTurnoverYear, _TransactionDateProperty)
            ValidationRules.AddRule(Of ServiceInvoiceRunWizard)(AddressOf ValidTransactionNumbering, _TransactionNumberProperty)
            ValidationRules.AddRule(Of ServiceInvoiceRunWizard)(AddressOf SalesOptionRequired, _AnalysisCodeProperty)
            ValidationRules.AddRule(Of ServiceInvoiceRunWizard)(AddressOf SalesOptionRequired, _SalesRepProperty)
            ValidationRules.AddRule(Of ServiceInvoiceRunWizard)(AddressOf SalesOptionRequired, _ProjectProperty)
        End Sub

        Private Shared Function SalesOptionRequired(target As ServiceInvoiceRunWizard, e As Csla.Validation.RuleArgs) As Boolean
            ' While the target's RuleState is non-zero, the rule passes without checking anything.
            If target.RuleState <> 0 Then
                Return True
            End If

            ' The description is set before the branch, so it is already in place whenever
            ' ValueRequired is consulted.
            e.Description = "Value is required"
            ' Each property is checked only when its Force flag is on; if the flag is off, control
            ' falls to the final Return True and the field may stay empty.
            Select Case e.PropertyName
                Case _AnalysisCodeProperty.Name
                    If DefaultManager.GetManager.DR.ForceAnalysisCode Then
                        Return CommonRules.ValueRequired(target, e)
                    End If

                Case _SalesRepProperty.Name
                    If DefaultManager.GetManager.DR.ForceSalesRep Then
                        Return CommonRules.ValueRequired(target, e)
                    End If

                Case _ProjectProperty.Name
                    If DefaultManager.GetManager.DR.ForceProject Then
                        Return CommonRules.ValueRequired(target, e)
                    End If

                ' A property the rule does not know about always passes.
                Case Else
                    Return True
            End Select

            Return True
        End Function

        ''' <summary>
        ''' Fails with Error severity only when neither the Service Invoicing nor the Sales Invoice
        ''' auto generator is active; if either one is active, the rule passes whatever
        ''' TransactionNumber holds.
        ''' </summary>
        Private Shared Function ValidTransactionNumbering(target As ServiceInvoiceRunWizard, e As Csla.Validation.RuleArgs) As Boolean
            If Not TransactionAutoNumber.UseAutoGenerator(GetType(ServiceInvoiceRunWizard)) AndAlso _
               Not TransactionAutoNumber.UseAutoGenerator(GetType(SalesInvoice)) Then
                e.Description = "Please activate auto numbering for Service Invoicing or Sales Invoices"
                e.Severity = Csla.Validation.RuleSeverity.Error
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Private so that instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
            'require use of factory method
        End Sub

        ''' <summary>
        ''' Refuses with a SecurityException when CanAccess is false, and otherwise passes
        ''' defaultTemplateId to DataPortal_Create as a SingleCriteria.
        ''' </summary>
        Public Shared Function GetObject(defaultTemplateId As Integer) As ServiceInvoiceRunWizard
            If Not CanAccess() Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(ServiceInvoiceRunWizard).Name))
            End If

            Return DataPortal.Create(Of ServiceInvoiceRunWizard)(New SingleCriteria(Of ServiceInvoiceRunWizard, Integer)(defaultTemplateId))
        End Function

        ''' <summary>
        ''' Uses LoadProperty throughout so that setting defaults neither raises change notification
        ''' nor clears the list; the rules are therefore run explicitly once at the end.
        ''' </summary>
        Protected Overloads Sub DataPortal_Create(criteria As SingleCriteria(Of ServiceInvoiceRunWizard, Integer))
            ' Set Defaults
            If TransactionAutoNumber.UseAutoGenerator(GetType(ServiceInvoiceRunWizard)) Then
                LoadProperty(_TransactionNumberProperty, TransactionNumbering.AutomaticServiceInvoicingNumbering)
            Else
                LoadProperty(_TransactionNumberProperty, TransactionNumbering.AutomaticSalesInvoiceNumbering)
            End If
            LoadProperty(_PrintDocumentProperty, True)
            LoadProperty(_EmailDocumentProperty, True)
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager().CM.SystemDate)

            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_ServiceItemsProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_IndustriesProperty, "-2")
            LoadProperty(_TerritoriesProperty, "-2")
            ' A positive ProcessableInvoiceStatus is loaded as the only status, for example 3
            ' becomes "3", and CanWriteProperty then locks it; zero or less falls back to "-2"
            ' like the other filters.
            If DefaultManager.GetManager.SV.ProcessableInvoiceStatus > 0 Then
                LoadProperty(_StatusesProperty, DefaultManager.GetManager.SV.ProcessableInvoiceStatus.ToString)
            Else
                LoadProperty(_StatusesProperty, "-2")
            End If
            LoadProperty(_DepartmentsProperty, "-2")
            LoadProperty(_AreasProperty, "-2")
            LoadProperty(_RequestTypesProperty, "-2")
            LoadProperty(_PrioritiesProperty, "-2")

            LoadProperty(_IncludeMetersProperty, True)
            LoadProperty(_IncludeServiceRequestsProperty, True)

            ' Reading PrinterName may throw on a machine without usable printer settings, so any
            ' exception leaves Printer as an empty string rather than stopping the object from
            ' being created.
            Dim oPrintLayout As New System.Drawing.Printing.PrinterSettings
            Try
                LoadProperty(_PrinterProperty, oPrintLayout.PrinterName)
            Catch ex As System.Exception
                LoadProperty(_PrinterProperty, "")
            End Try

            ' The template id is stored exactly as the caller passed it.
            LoadProperty(_TemplateIdProperty, criteria.Value)
            LoadProperty(_AlwaysUseInvoiceCustomerProperty, False)
            ' Runs every rule against the loaded defaults, since LoadProperty triggers none of
            ' them; broken rules, such as a missing numbering generator, show at once.
            ValidationRules.CheckRules()

            ' The base create runs last, after all defaults are in place.
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' The list depends only on the date, the two include flags and the string filters;
        ''' consolidation, sales options and output settings play no part in building it.
        ''' </summary>
        Public Sub BuildServiceInvoiceRunWizardList()
            ' Goes through SetProperty so that change notification is raised; OnPropertyChanged
            ' ignores this property's name, so the new list is kept.
            SetProperty(_ServiceInvoiceRunWizardListProperty, ServiceInvoiceRunWizardInfoList.GetList(TransactionDate, _
                IncludeMeters, _
                IncludeServiceRequests, _
                ServiceItems, _
                Customers, _
                Groups, _
                SortCodes, _
                Industries, _
                Territories, _
                RequestTypes, _
                Departments, _
                Areas, _
                Priorities, _
                Statuses))
        End Sub

#Region "ILockableObject"

        ''' <summary>
        ''' A fixed description, the same for every instance.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
            Get
                Return "Periodic Bill Processing"
            End Get
        End Property

        ''' <summary>
        ''' Always 1, so every instance of the wizard reports the same lock Id.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
            Get
                Return 1
            End Get
        End Property

#End Region

    End Class
End Namespace
