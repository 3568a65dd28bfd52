' Holds one job record as a read-only CSLA object for export, filled from a single data-reader
' row. A caller in the same assembly calls GetObject with a reader already positioned on a row.
' The data portal creates the instance and runs Child_Fetch, which copies each column into a
' registered property and, when access is allowed, loads the job's custom fields by its Id from
' the same reader. Every value is set once at fetch time through LoadProperty. Afterwards the
' public properties only read, some through GetProperty, which applies CSLA read authorization,
' and some through ReadProperty, which skips it.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Export
''' <summary>
''' Makes component-model consumers such as data binding ask CalvefenTypeDescriptionProvider for
''' this type's property descriptors instead of using the default reflection-based provider.
''' </summary>
<TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of JobExportInfo)))>
Public Class JobExportInfo
    Inherits CalvefenReadOnlyBase(Of JobExportInfo)
    Implements Common.Enquiry.IExtendedPropertyInfoList

    ''' <summary>
    ''' Overrides the base class Id and reads through ReadProperty, so it returns the loaded JobId
    ''' even if a read rule on the property would deny the caller; Child_Fetch also reads it this
    ''' way to pass the Id to the custom field fetch.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return ReadProperty(_idProperty)
        End Get
    End Property

    ''' <summary>
    ''' CSLA keys each stored value by its registered PropertyInfo, and the lambda supplies the
    ''' property name. LoadProperty in Child_Fetch and ReadProperty in the getter must therefore use
    ''' this same shared field.
    ''' </summary>
    Private Shared ReadOnly _idProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public ReadOnly Property Code As String
        Get
            ' Like Id, Notes, Active and the sales and analysis fields, Code uses ReadProperty and
            ' so ignores authorization rules that GetProperty would apply.
            Return ReadProperty(_codeProperty)
        End Get
    End Property

    Private Shared ReadOnly _codeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

    Public ReadOnly Property Description As String
        Get
            ' GetProperty first checks the caller's read permission on this property. When that
            ' permission is denied, CSLA returns the default value (Nothing for a string) instead
            ' of the stored description.
            Return GetProperty(_descriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _descriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    Public ReadOnly Property ExtendedDescription As String
        Get
            Return GetProperty(_extendedDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _extendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)

    Public ReadOnly Property Remarks As String
        Get
            Return GetProperty(_remarksProperty)
        End Get
    End Property

    Private Shared ReadOnly _remarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)

    Public ReadOnly Property Notes As String
        Get
            Return ReadProperty(_notesProperty)
        End Get
    End Property

    Private Shared ReadOnly _notesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

    Public ReadOnly Property JobTemplateCode As String
        Get
            Return GetProperty(_jobTemplateCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _jobTemplateCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobTemplateCode)

    ''' <summary>
    ''' The property name keeps its spelling, but Child_Fetch fills it from the
    ''' JobTemplateDescription column. Renaming the property changes the name the lambda registers,
    ''' not the column it is read from.
    ''' </summary>
    Public ReadOnly Property JobTemplateDesription As String
        Get
            Return GetProperty(_jobTemplateDesriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _jobTemplateDesriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobTemplateDesription)

    Public ReadOnly Property SortCode As String
        Get
            Return GetProperty(_sortCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _sortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)

    Public ReadOnly Property SortCodeDescription As String
        Get
            Return GetProperty(_sortCodeDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _sortCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeDescription)

    ''' <summary>
    ''' Backed by the IsActive column rather than a column named Active, and read without
    ''' authorization checks.
    ''' </summary>
    Public ReadOnly Property Active As Boolean
        Get
            Return ReadProperty(_activeProperty)
        End Get
    End Property

    Private Shared ReadOnly _activeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    Public ReadOnly Property JobGroupCode As String
        Get
            Return GetProperty(_jobGroupCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _jobGroupCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobGroupCode)

    Public ReadOnly Property JobGroupDescription As String
        Get
            Return GetProperty(_jobGroupDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _jobGroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobGroupDescription)

    Public ReadOnly Property DocumentFolder As String
        Get
            Return GetProperty(_documentFolderProperty)
        End Get
    End Property

    Private Shared ReadOnly _documentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)

    Public ReadOnly Property CustomerCode As String
        Get
            Return GetProperty(_customerCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _customerCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerCode)

    Public ReadOnly Property CustomerName As String
        Get
            Return GetProperty(_customerNameProperty)
        End Get
    End Property

    Private Shared ReadOnly _customerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerName)

    Public ReadOnly Property CustomerOrderNumber As String
        Get
            Return GetProperty(_customerOrderNumberProperty)
        End Get
    End Property

    Private Shared ReadOnly _customerOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerOrderNumber)

    Public ReadOnly Property PriorityCode As String
        Get
            Return GetProperty(_priorityCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _priorityCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriorityCode)

    ''' <summary>
    ''' Unlike JobTemplateDesription, whose column is spelled correctly, Child_Fetch reads this
    ''' value from a column with the same spelling, PriortyDescription.
    ''' </summary>
    Public ReadOnly Property PriortyDescription As String
        Get
            Return GetProperty(_priortyDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _priortyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriortyDescription)

    Public ReadOnly Property StatusCode As String
        Get
            Return GetProperty(_statusCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _statusCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StatusCode)

    Public ReadOnly Property StatusDescription As String
        Get
            Return GetProperty(_statusDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _statusDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StatusDescription)

    Public ReadOnly Property JobPostByMethod As String
        Get
            Return GetProperty(_JobPostByMethodProperty)
        End Get
    End Property

    Private Shared ReadOnly _JobPostByMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobPostByMethod)

    Public ReadOnly Property JobInvoicingMethod As String
        Get
            Return GetProperty(_JobInvoicingMethodProperty)
        End Get
    End Property

    Private Shared ReadOnly _JobInvoicingMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobInvoicingMethod)

    Public ReadOnly Property ProjectCode As String
        Get
            Return GetProperty(_projectCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _projectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)

    Public ReadOnly Property ProjectName As String
        Get
            Return GetProperty(_projectNameProperty)
        End Get
    End Property

    Private Shared ReadOnly _projectNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectName)

    Public ReadOnly Property ProjectDescription As String
        Get
            Return GetProperty(_projectDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _projectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)

    Public ReadOnly Property AdvancedJob As Boolean
        Get
            Return GetProperty(_advancedJobProperty)
        End Get
    End Property

    Private Shared ReadOnly _advancedJobProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AdvancedJob)

    ''' <summary>
    ''' Child_Fetch reads this value with GetInteger and has no IsDBNull test for it, unlike the two
    ''' completion dates.
    ''' </summary>
    Public ReadOnly Property DaysQuoteAppliesFor As Integer
        Get
            Return GetProperty(_daysQuoteAppliesForProperty)
        End Get
    End Property

    Private Shared ReadOnly _daysQuoteAppliesForProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DaysQuoteAppliesFor)

    ''' <summary>
    ''' StartDate is a non-nullable Date and is read with GetDateTime directly. Only the target and
    ''' actual completion dates get a DBNull test.
    ''' </summary>
    Public ReadOnly Property StartDate As Date
        Get
            Return GetProperty(_startDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _startDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)

    ''' <summary>
    ''' Nullable, so a job without a target completion date carries Nothing. Child_Fetch stores
    ''' Nothing when the column is DBNull.
    ''' </summary>
    Public ReadOnly Property TargetCompletionDate As Date?
        Get
            Return GetProperty(_targetCompletionDateProperty)
        End Get
    End Property

    ''' <summary>
    ''' Registered with the same Date? type as the property, so the Nothing loaded for a DBNull
    ''' column stays "no value". With a plain Date, VB would turn Nothing into the default Date.
    ''' </summary>
    Private Shared ReadOnly _targetCompletionDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.TargetCompletionDate)

    Public ReadOnly Property ActualCompletionDate As Date?
        Get
            Return GetProperty(_actualCompletionDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _actualCompletionDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.ActualCompletionDate)

    Public ReadOnly Property TaxCode As String
        Get
            Return GetProperty(_taxCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _taxCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCode)

    ''' <summary>
    ''' The markup values come from columns spelled with MarkUp (LabourMarkUp, MaterialMarkUp and so
    ''' on). Of the properties, only SubContractMarkUp keeps that casing.
    ''' </summary>
    Public ReadOnly Property LabourMarkup As Decimal
        Get
            Return GetProperty(_labourMarkupProperty)
        End Get
    End Property

    Private Shared ReadOnly _labourMarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LabourMarkup)

    Public ReadOnly Property MaterialMarkup As Decimal
        Get
            Return GetProperty(_materialMarkupProperty)
        End Get
    End Property

    Private Shared ReadOnly _materialMarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MaterialMarkup)

    Public ReadOnly Property PurchaseMarkup As Decimal
        Get
            Return GetProperty(_purchaseMarkupProperty)
        End Get
    End Property

    Private Shared ReadOnly _purchaseMarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PurchaseMarkup)

    Public ReadOnly Property SubContractMarkUp As Decimal
        Get
            Return GetProperty(_subContractMarkUpProperty)
        End Get
    End Property

    Private Shared ReadOnly _subContractMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SubContractMarkUp)

    Public ReadOnly Property EquipmentMarkup As Decimal
        Get
            Return GetProperty(_equipmentMarkupProperty)
        End Get
    End Property

    Private Shared ReadOnly _equipmentMarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.EquipmentMarkup)

    Public ReadOnly Property ContractValue As Decimal
        Get
            Return GetProperty(_contractValueProperty)
        End Get
    End Property

    Private Shared ReadOnly _contractValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ContractValue)

    Public ReadOnly Property RetentionPolicyCode As String
        Get
            Return GetProperty(_RetentionPolicyCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _RetentionPolicyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.RetentionPolicyCode)

    Public ReadOnly Property RetentionPolicyDescription As String
        Get
            Return GetProperty(_RetentionPolicyDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _RetentionPolicyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.RetentionPolicyDescription)

    Public ReadOnly Property Ceiling As Decimal
        Get
            Return GetProperty(_CeilingProperty)
        End Get
    End Property

    Private Shared ReadOnly _CeilingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Ceiling)

    ''' <summary>
    ''' Each stop flag comes from a Boolean column of the same name. Child_Fetch loads them in a
    ''' different order (costs, estimates, orders, invoices) than they are declared here, which has
    ''' no effect because each call names its own property.
    ''' </summary>
    Public ReadOnly Property StopOrders As Boolean
        Get
            Return GetProperty(_StopOrdersProperty)
        End Get
    End Property

    Private Shared ReadOnly _StopOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopOrders)

    Public ReadOnly Property StopEstimates As Boolean
        Get
            Return GetProperty(_StopEstimatesProperty)
        End Get
    End Property

    Private Shared ReadOnly _StopEstimatesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopEstimates)

    Public ReadOnly Property StopInvoices As Boolean
        Get
            Return GetProperty(_StopInvoicesProperty)
        End Get
    End Property

    Private Shared ReadOnly _StopInvoicesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopInvoices)

    Public ReadOnly Property StopCosts As Boolean
        Get
            Return GetProperty(_StopCostsProperty)
        End Get
    End Property

    Private Shared ReadOnly _StopCostsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopCosts)

    Public ReadOnly Property HoldReason As String
        Get
            Return GetProperty(_HoldReasonProperty)
        End Get
    End Property

    Private Shared ReadOnly _HoldReasonProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.HoldReason)

    ''' <summary>
    ''' Set only in Child_Fetch, and only when the CanAccess check passes; otherwise it stays
    ''' Nothing. It is typed on JobCosting.JobInfo, not on this class.
    ''' </summary>
    Private _extendedProperties As Common.Enquiry.CustomFields(Of JobCosting.JobInfo)

    ''' <summary>
    ''' Marks the property with the object name Job for the extended-properties handling in Core.
    ''' </summary>
    <Core.ExtendedProperties.ExtendedPropertyObject("Job")>
    Public ReadOnly Property ExtendedProperties As Common.Enquiry.ICustomFields Implements Common.Enquiry.IExtendedPropertyInfoList.ExtendedProperties
        Get
            ' Returns the CustomFields instance through the ICustomFields interface. Callers must
            ' allow for Nothing when the fetch was skipped because access was denied.
            Return _extendedProperties
        End Get
    End Property

    ''' <summary>
    ''' These last four PropertyInfo fields are declared before their properties and have no
    ''' Property suffix. Declaration order does not matter, because shared field initializers run
    ''' before any instance is created and fetched.
    ''' </summary>
    Private Shared ReadOnly _salesRepresentative As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentative)

    Public ReadOnly Property SalesRepresentative As String
        Get
            Return ReadProperty(_salesRepresentative)
        End Get
    End Property

    Private Shared ReadOnly _salesRepresentativeName As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)

    Public ReadOnly Property SalesRepresentativeName As String
        Get
            Return ReadProperty(_salesRepresentativeName)
        End Get
    End Property

    Private Shared ReadOnly _analysisCode As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)

    Public ReadOnly Property AnalysisCode As String
        Get
            Return ReadProperty(_analysisCode)
        End Get
    End Property

    Private Shared ReadOnly _analysisCodeDescription As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)

    Public ReadOnly Property AnalysisCodeDescription As String
        Get
            Return ReadProperty(_analysisCodeDescription)
        End Get
    End Property

    ''' <summary>
    ''' Runs when the data portal handles FetchChild in GetObject. It reads each column by name from
    ''' the reader's current row, so the query behind the reader must return every column named
    ''' here.
    ''' </summary>
    Private Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)
        With edr
            ' Id has to be set before the custom field fetch at the end of this method, because
            ' that fetch passes Id as its key.
            LoadProperty(_idProperty, .GetInteger("JobId"))
            LoadProperty(_codeProperty, .GetString("Code"))
            LoadProperty(_descriptionProperty, .GetString("Description"))
            LoadProperty(_extendedDescriptionProperty, .GetString("ExtendedDescription"))
            LoadProperty(_remarksProperty, .GetString("Remarks"))
            LoadProperty(_notesProperty, .GetString("Notes"))
            LoadProperty(_jobTemplateCodeProperty, .GetString("JobTemplateCode"))
            LoadProperty(_jobTemplateDesriptionProperty, .GetString("JobTemplateDescription"))
            LoadProperty(_sortCodeProperty, .GetString("SortCode"))
            LoadProperty(_sortCodeDescriptionProperty, .GetString("SortCodeDescription"))
            LoadProperty(_activeProperty, .GetBoolean("IsActive"))
            LoadProperty(_jobGroupCodeProperty, .GetString("JobGroupCode"))
            LoadProperty(_jobGroupDescriptionProperty, .GetString("JobGroupDescription"))
            LoadProperty(_documentFolderProperty, .GetString("DocumentFolder"))
            LoadProperty(_customerCodeProperty, .GetString("CustomerCode"))
            LoadProperty(_customerNameProperty, .GetString("CustomerName"))
            LoadProperty(_customerOrderNumberProperty, .GetString("CustomerOrderNumber"))
            LoadProperty(_priorityCodeProperty, .GetString("PriorityCode"))
            LoadProperty(_priortyDescriptionProperty, .GetString("PriortyDescription"))
            LoadProperty(_statusCodeProperty, .GetString("StatusCode"))
            LoadProperty(_statusDescriptionProperty, .GetString("StatusDescription"))
            LoadProperty(_JobPostByMethodProperty, .GetString("JobPostByMethod"))
            LoadProperty(_JobInvoicingMethodProperty, .GetString("JobInvoicingMethod"))
            LoadProperty(_projectCodeProperty, .GetString("ProjectCode"))
            LoadProperty(_projectNameProperty, .GetString("ProjectName"))
            LoadProperty(_projectDescriptionProperty, .GetString("ProjectDescription"))
            LoadProperty(_advancedJobProperty, .GetBoolean("AdvancedJob"))
            LoadProperty(_daysQuoteAppliesForProperty, .GetInteger("DaysQuoteAppliesFor"))
            LoadProperty(_startDateProperty, .GetDateTime("StartDate"))
            ' Nullable dates are tested for DBNull before GetDateTime, so a missing target date
            ' becomes Nothing instead of being read as a date.
            If .IsDBNull("TargetCompletionDate") Then
                LoadProperty(_targetCompletionDateProperty, Nothing)
            Else
                LoadProperty(_targetCompletionDateProperty, .GetDateTime("TargetCompletionDate"))
            End If
            ' The same pattern applies to the actual completion date: a DBNull column loads
            ' Nothing.
            If .IsDBNull("ActualCompletionDate") Then
                LoadProperty(_actualCompletionDateProperty, Nothing)
            Else
                LoadProperty(_actualCompletionDateProperty, .GetDateTime("ActualCompletionDate"))
            End If
            LoadProperty(_taxCodeProperty, .GetString("TaxCode"))
            LoadProperty(_labourMarkupProperty, .GetDecimal("LabourMarkUp"))
            LoadProperty(_materialMarkupProperty, .GetDecimal("MaterialMarkUp"))
            LoadProperty(_purchaseMarkupProperty, .GetDecimal("PurchaseMarkUp"))
            LoadProperty(_subContractMarkUpProperty, .GetDecimal("SubContractMarkUp"))
            LoadProperty(_equipmentMarkupProperty, .GetDecimal("EquipmentMarkUp"))
            LoadProperty(_contractValueProperty, .GetDecimal("ContractValue"))
            ' Ceiling is loaded just before the retention policy fields. Load order does not
            ' change any value, since each call targets its own property.
            LoadProperty(_CeilingProperty, .GetDecimal("Ceiling"))
            LoadProperty(_RetentionPolicyCodeProperty, .GetString("RetentionPolicyCode"))
            LoadProperty(_RetentionPolicyDescriptionProperty, .GetString("RetentionPolicyDescription"))
            LoadProperty(_StopCostsProperty, .GetBoolean("StopCosts"))
            LoadProperty(_StopEstimatesProperty, .GetBoolean("StopEstimates"))
            LoadProperty(_StopOrdersProperty, .GetBoolean("StopOrders"))
            LoadProperty(_StopInvoicesProperty, .GetBoolean("StopInvoices"))
            LoadProperty(_HoldReasonProperty, .GetString("HoldReason"))
            ' These four fill the fields registered last in the class, whose getters read through
            ' ReadProperty.
            LoadProperty(_analysisCode, .GetString("AnalysisCode"))
            LoadProperty(_analysisCodeDescription, .GetString("AnalysisCodeDescription"))
            LoadProperty(_salesRepresentative, .GetString("SalesRepresentative"))
            LoadProperty(_salesRepresentativeName, .GetString("SalesRepresentativeName"))
            ' CanAccess is asked of the extended property info list type, not of this class. When
            ' it is False, the custom fields are not fetched at all and ExtendedProperties returns
            ' Nothing.
            If CalvefenReadOnlyListBase(Of JobCosting.Enquiry.ExtendedPropertyInfoList, Common.Enquiry.ExtendedPropertyInfo).CanAccess Then
                ' FetchChild builds the CustomFields collection from the job Id loaded above and
                ' the same reader, still on the current row. It needs Id, which is why it follows
                ' the LoadProperty calls.
                _extendedProperties = DataPortal.FetchChild(Of Common.Enquiry.CustomFields(Of JobCosting.JobInfo))(Id, edr)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Friend, so only code in this assembly can create instances. The reader must already be
    ''' positioned on the job's row, because Child_Fetch reads that row without calling Read to
    ''' advance.
    ''' </summary>
    Friend Shared Function GetObject(edr As Core.Data.ExtendedSafeDataReader) As JobExportInfo
        ' FetchChild creates a new JobExportInfo marked as a child and dispatches to the private
        ' Child_Fetch, passing the reader as its argument.
        Return Csla.DataPortal.FetchChild(Of JobExportInfo)(edr)
    End Function

End Class
End Namespace
