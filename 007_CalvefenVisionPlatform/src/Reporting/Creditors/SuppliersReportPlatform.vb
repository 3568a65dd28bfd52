' Holds the filter and sort parameters for a supplier list report and fetches its data. The
' supplier, group and sort-code filters are kept as strings of IDs, each starting at "-2". The
' group and sort-code filters carry SQL that turns the chosen IDs into a comma-separated list of
' codes. SourceList lets a caller narrow the report to chosen suppliers by writing SupplierId.
' GetReportData passes the three ID strings as table parameters, plus IncludeInactive, to the
' [rpt].[SupplierList] procedure.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Creditors

    <Serializable()> _
    Public Class SuppliersReportPlatform
        Inherits ReportingBusinessBase(Of SuppliersReportPlatform)

#Region " Business Properties & Methods "

        Private Shared ReadOnly _SupplierIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierId)
        ''' <summary>
        ''' This property has no ReportParameterAttribute, so it is set through SourceList or code
        ''' rather than from a parameter control.
        ''' </summary>
        Public Property SupplierId() As String
            Get
                Return GetProperty(_SupplierIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SupplierIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        ''' <summary>
        ''' The attached query joins the Code of each supplier group whose ID appears in place of
        ''' {0} into one comma-separated string; COALESCE keeps a comma off the first element.
        ''' </summary>
        <Platform.Validation.Required()>
        <ReportParameterAttribute("Calvefen.Vision.WinUI.Reporting.Controls.SupplierGroupCheckedComboBoxEdit",
                                  ParameterControlCategory.Filtering,
                                  0,
                                  "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[SupplierGroup] WHERE [SupplierGroupId] IN ({0});SELECT @Output")>
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupsProperty, value)

            End Set
        End Property

        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        ''' <summary>
        ''' Works like Groups but looks the codes up in [cm].[SortCode]; the joined text is limited
        ''' by the NVARCHAR(255) variable.
        ''' </summary>
        <Platform.Validation.Required()>
        <ReportParameterAttribute("Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit",
                                  ParameterControlCategory.Filtering,
                                  1,
                                  "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameterAttribute("DevExpress.XtraEditors.CheckEdit",
                                  ParameterControlCategory.Filtering,
                                  2)>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The values start at 1, so the enum default of 0 matches no member; the constructor loads
        ''' Code instead.
        ''' </summary>
        Public Enum SuppliersReportSortOrder
            Code = 1
            [Group] = 2
            SortCode = 3
            Name = 4
        End Enum

        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of SuppliersReportSortOrder) = RegisterProperty(Of SuppliersReportSortOrder)(Function(c) c.SortOrder)
        <ReportParameterAttribute("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit",
                                  ParameterControlCategory.Sorting,
                                  GetType(SuppliersReportSortOrder))>
        Public Property SortOrder() As SuppliersReportSortOrder
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(ByVal value As SuppliersReportSortOrder)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This write-only override redirects the incoming list into SupplierId through its setter,
        ''' so SetProperty handling applies as for any other write.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(value As String)
                SupplierId = value
            End Set
        End Property

        ''' <summary>
        ''' LoadProperty bypasses rules, so CheckRules follows to evaluate the Required checks on
        ''' Groups and SortCodes against their starting values.
        ''' </summary>
        Public Sub New()
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_SupplierIdProperty, "-2")
            LoadProperty(_SortOrderProperty, SuppliersReportSortOrder.Code)
            LoadProperty(_IncludeInactiveProperty, False)
            'Validate root object so we know at the start whether or not to enable 'OK' button.
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Report Code "

        Public Shared Function GetReport(defaultTemplate As String) As SuppliersReportPlatform

            ' Calls the base factory with the report name Suppliers and the caller's template.
            Return GetObject("Suppliers", defaultTemplate)

        End Function

        ''' <summary>
        ''' The three ID strings go through the AddTableParameter extension rather than
        ''' AddWithValue, while IncludeInactive is sent as a plain value; both Using blocks dispose
        ''' the command and connection once LoadDataSet returns.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            Using mgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = Core.Data.ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[SupplierList]")
                    cmd.Parameters.AddTableParameter("@SupplierId", SupplierId)
                    cmd.Parameters.AddTableParameter("@GroupId", Groups)
                    cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    Return LoadDataSet(cmd, {"Company", "Supplier"})
                End Using
            End Using

        End Function

#End Region

    End Class

End Namespace
