' Describes the parameters of the opportunities report and fetches its data, following the same
' pattern as the leads report. Each filter is a CSLA managed property whose ReportParameter
' attribute sets its editor, category, position and the SQL batch that turns selected ids into a
' comma-joined code list. IncludeLostWon governs StartDate twice: a rule requires a date while it
' is on, and CanWriteProperty clears and refuses the date while it is off. GetReportData binds
' every filter to the [rpt].[Opportunities] command and loads Company, Opportunity and Contact
' tables into a DataSet.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.ContactManagement

    ''' <summary>
    ''' Each value the report needs is a registered managed property. A new filter needs a
    ''' PropertyInfo registration, the public property, and a matching parameter added in
    ''' GetReportData.
    ''' </summary>
    <Serializable()>
    Public Class OpportunityReportPlatform
        Inherits ReportingBusinessBase(Of OpportunityReportPlatform)

#Region " Business Properties "

        Shared ReadOnly _SaleIdProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SaleId)
        Public Property SaleId As String
            Get
                Return GetProperty(_SaleIdProperty)
            End Get
            Set(value As String)
                SetProperty(_SaleIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Shown in the Sorting category through an enumeration lookup over
        ''' OpportunityReportSortOrder. Its FilterIndex 0 is shared with SalesSource, which belongs
        ''' to the Filtering category.
        ''' </summary>
        Shared ReadOnly _SortByProperty As PropertyInfo(Of OpportunityReportSortOrder) = _
        RegisterProperty(Of OpportunityReportSortOrder)(Function(c) c.SortBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, _
        GetType(OpportunityReportSortOrder), FilterIndex:=0)> _
        Public Property SortBy As OpportunityReportSortOrder
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(value As OpportunityReportSortOrder)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        Shared ReadOnly _SalesSourceProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SalesSource)
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SalesSourceCheckedComboBoxEdit", _
        ParameterControlCategory.Filtering, FilterIndex:=0, FilterFormat:="DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [crm].[SalesSource] WHERE [SalesSourceId] IN ({0});SELECT @Output")> _
        Public Property SalesSource As String
            Get
                Return GetProperty(_SalesSourceProperty)
            End Get
            Set(value As String)
                SetProperty(_SalesSourceProperty, value)
            End Set
        End Property

        Shared ReadOnly _SalesCategoryProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SalesCategory)
        ''' <summary>
        ''' Second required filter (FilterIndex 1), using the same code-joining batch against
        ''' [crm].[SalesCategory].
        ''' </summary>
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SalesCategoryCheckedComboBoxEdit", _
        ParameterControlCategory.Filtering, FilterIndex:=1, FilterFormat:="DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [crm].[SalesCategory] WHERE [SalesCategoryId] IN ({0});SELECT @Output")> _
        Public Property SalesCategory As String
            Get
                Return GetProperty(_SalesCategoryProperty)
            End Get
            Set(value As String)
                SetProperty(_SalesCategoryProperty, value)
            End Set
        End Property

        Shared ReadOnly _SalesProcessProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SalesProcess)
        ''' <summary>
        ''' Third required filter; its codes are read from [crm].[SalesProcess].
        ''' </summary>
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SalesProcessCheckedComboBoxEdit", _
        ParameterControlCategory.Filtering, FilterIndex:=2, FilterFormat:="DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [crm].[SalesProcess] WHERE [SalesProcessId] IN ({0});SELECT @Output")> _
        Public Property SalesProcess As String
            Get
                Return GetProperty(_SalesProcessProperty)
            End Get
            Set(value As String)
                SetProperty(_SalesProcessProperty, value)
            End Set
        End Property

        Shared ReadOnly _SalesStageProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SalesStage)
        ''' <summary>
        ''' Fourth and last required filter; its codes are read from [crm].[SalesStage].
        ''' </summary>
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SalesStageCheckedComboBoxEdit", _
        ParameterControlCategory.Filtering, FilterIndex:=3, FilterFormat:="DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [crm].[SalesStage] WHERE [SalesStageId] IN ({0});SELECT @Output")> _
        Public Property SalesStage As String
            Get
                Return GetProperty(_SalesStageProperty)
            End Get
            Set(value As String)
                SetProperty(_SalesStageProperty, value)
            End Set
        End Property

        Shared ReadOnly _CampaignProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Campaign)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CampaignCheckedComboBoxEdit", _
        ParameterControlCategory.Filtering, FilterIndex:=4, FilterFormat:="DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [crm].[Campaign] WHERE [CampaignId] IN ({0});SELECT @Output")> _
        Public Property Campaign As String
            Get
                Return GetProperty(_CampaignProperty)
            End Get
            Set(value As String)
                SetProperty(_CampaignProperty, value)
            End Set
        End Property

        Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SalesRepresentative)
        ''' <summary>
        ''' From here on, the lookup batches read codes from the [dr] schema instead of [crm].
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SalesRepresentativeCheckedComboBoxEdit", _
        ParameterControlCategory.Filtering, FilterIndex:=5, FilterFormat:="DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [dr].[SalesRepresentative] WHERE [SalesRepresentativeId] IN ({0});SELECT @Output")> _
        Public Property SalesRepresentative As String
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
            Set(value As String)
                SetProperty(_SalesRepresentativeProperty, value)
            End Set
        End Property

        Shared ReadOnly _CustomerProperty As PropertyInfo(Of String) = _
       RegisterProperty(Of String)(Function(c) c.Customer)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", _
        ParameterControlCategory.Filtering, FilterIndex:=6, FilterFormat:="DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")> _
        Public Property Customer As String
            Get
                Return GetProperty(_CustomerProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomerProperty, value)
            End Set
        End Property

        Shared ReadOnly _IndustryProperty As PropertyInfo(Of String) = _
       RegisterProperty(Of String)(Function(c) c.Industry)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.IndustryCheckedComboBoxEdit", _
        ParameterControlCategory.Filtering, FilterIndex:=7, FilterFormat:="DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Industry] WHERE [IndustryId] IN ({0});SELECT @Output")> _
        Public Property Industry As String
            Get
                Return GetProperty(_IndustryProperty)
            End Get
            Set(value As String)
                SetProperty(_IndustryProperty, value)
            End Set
        End Property

        Shared ReadOnly _TerritoryProperty As PropertyInfo(Of String) = _
       RegisterProperty(Of String)(Function(c) c.Territory)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TerritoryCheckedComboBoxEdit", _
        ParameterControlCategory.Filtering, FilterIndex:=8, FilterFormat:="DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Territory] WHERE [TerritoryId] IN ({0});SELECT @Output")> _
        Public Property Territory As String
            Get
                Return GetProperty(_TerritoryProperty)
            End Get
            Set(value As String)
                SetProperty(_TerritoryProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Controls StartDate in two places. StartDateRequired fails without a date while this is
        ''' True, and CanWriteProperty wipes and locks StartDate while this is False.
        ''' </summary>
        Shared ReadOnly _IncludeLostWonProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IncludeLostWon)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, FilterIndex:=9)> _
        Public Property IncludeLostWon As Boolean
            Get
                Return GetProperty(_IncludeLostWonProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeLostWonProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Nullable, so no date reaches the command as DBNull. SuppressException makes a refused
        ''' write silently ignored. CanWriteProperty refuses this property whenever IncludeLostWon
        ''' is False.
        ''' </summary>
        Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date?) = _
        RegisterProperty(Of Date?)(Function(c) c.StartDate)
        <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, FilterIndex:=10)> _
        Public Property StartDate As Date?
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date?)
                SetProperty(_StartDateProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property

#End Region

#Region " Shared Properties "

        ''' <summary>
        ''' Options listed by the SortBy editor. None is the zero value and so is SortBy's value
        ''' until assigned.
        ''' </summary>
        Public Enum OpportunityReportSortOrder
            None = 0
            Code = 1
            Description = 2
        End Enum

#End Region

#Region " Inherited Properties "

        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                SaleId = value
            End Set
        End Property

#End Region

#Region " Business Methods "

#Region " Constructors "

        Public Sub New()

            ' Include any custom business rules here:
            ValidationRules.AddRule(Of OpportunityReportPlatform)(AddressOf StartDateRequired, _StartDateProperty)
            ' Declares StartDate dependent on IncludeLostWon, so changing IncludeLostWon reruns
            ' the StartDate rule. Otherwise a broken rule could outlive the state that caused it.
            ValidationRules.AddDependentProperty(_IncludeLostWonProperty, _StartDateProperty)
            ' Runs all rules once during construction, so validity is established before any
            ' property is set.
            ValidationRules.CheckRules()

        End Sub

        ''' <summary>
        ''' Returns True, meaning valid, when RuleState is not 0, skipping the check. Otherwise the
        ''' single failing case is IncludeLostWon True with no StartDate. IncludeLostWon False
        ''' always passes, and True with a date passes.
        ''' </summary>
        Private Shared Function StartDateRequired(target As OpportunityReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> 0 Then
                Return True
            End If
            If target.IncludeLostWon Then
                If Not target.StartDate.HasValue Then
                    ' This message becomes the broken-rule description recorded against StartDate.
                    e.Description = "Cannot include closed Opportunity without a start date"
                    Return False
                End If
            End If
            Return True
        End Function

#End Region

#Region " Properties "

        ''' <summary>
        ''' Factory method: forwards the report name Opportunities and the caller's default template
        ''' to the base GetObject and returns the result as this type.
        ''' </summary>
        Public Shared Function GetReport(defaultTemplate As String) As OpportunityReportPlatform
            Return GetObject("Opportunities", defaultTemplate)
        End Function

#End Region

#End Region

        ''' <summary>
        ''' When asked about StartDate while IncludeLostWon is False, loads Nothing directly into
        ''' the field (bypassing rules and authorization) and returns False. The setter's
        ''' SuppressException then discards the incoming date. This keeps StartDate empty until
        ''' IncludeLostWon is ticked, and the clearing occurs on every query of StartDate's
        ''' writability. Other properties, and StartDate with IncludeLostWon True, use the base
        ''' check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_StartDateProperty.Name) AndAlso Not IncludeLostWon Then
                LoadProperty(_StartDateProperty, Nothing)
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Opens a platform connection through the company connection manager and creates the
        ''' [rpt].[Opportunities] report command. It binds each filter and returns the DataSet
        ''' loaded from it. The nested Using blocks dispose the command and the manager even if
        ''' loading fails.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            ' Begin the data access
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[Opportunities]")

                    ' Add parameters
                    cmd.Parameters.AddTableParameter("@SaleId", SaleId)
                    ' Every string filter is passed through AddTableParameter under its @...Id
                    ' name, whether or not it was filled in. The extension decides how the value
                    ' is encoded.
                    cmd.Parameters.AddTableParameter("@CampaignId", Campaign)
                    cmd.Parameters.AddTableParameter("@SalesSourceId", SalesSource)
                    cmd.Parameters.AddTableParameter("@SalesCategoryId", SalesCategory)
                    cmd.Parameters.AddTableParameter("@SalesProcessId", SalesProcess)
                    cmd.Parameters.AddTableParameter("@SalesStageId", SalesStage)
                    cmd.Parameters.AddTableParameter("@SalesRepresentativeId", SalesRepresentative)
                    cmd.Parameters.AddTableParameter("@CustomerId", Customer)
                    cmd.Parameters.AddTableParameter("@IndustryId", Industry)
                    cmd.Parameters.AddTableParameter("@TerritoryId", Territory)
                    ' Sent as a plain Boolean value, so False is passed explicitly rather than
                    ' omitted.
                    cmd.Parameters.AddWithValue("@IncludeLostWon", IncludeLostWon)
                    ' IIf evaluates both arguments before choosing one. GetValueOrDefault avoids
                    ' the exception .Value would raise on an empty date. A missing StartDate
                    ' becomes DBNull.Value.
                    cmd.Parameters.AddWithValue("@StartDate", IIf(StartDate.HasValue, StartDate.GetValueOrDefault, DBNull.Value))

                    'Load the DataSet
                    Return LoadDataSet(cmd, New String() {"Company", "Opportunity", "Contact"})
                End Using
            End Using

        End Function

    End Class

End Namespace
