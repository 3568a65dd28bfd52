' Holds the filter values for a service request card report and fetches its data from the stored
' procedure [rpt].[ServiceRequestCard]. Each filter is a string of IDs registered as a CSLA
' managed property. Its ReportParameter attribute names the checked combo editor, the position and
' a SQL template that turns the IDs into a comma list of codes for display. No defaults or rules
' are set here. The write-only SourceList feeds ServiceRequestId, so a list of IDs handed in from
' elsewhere becomes the request filter. GetReport creates instances through the base GetObject,
' and GetReportData sends all seven filters as table parameters and loads eight named tables.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Reporting.Service
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Namespace Reporting.Service

    <Serializable()> _
    Public Class ServiceRequestCardReportPlatform
        Inherits ReportingBusinessBase(Of ServiceRequestCardReportPlatform)


#Region " Business Methods "

#Region " Business Properties And Methods "

#Region " Properties "


        ''' <summary>
        ''' Service request ID list and first filter (position 1); SourceList writes into it as
        ''' well. Its display SQL joins request numbers rather than codes.
        ''' </summary>
        Private Shared ReadOnly _ServiceRequestIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequestId)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceRequestCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [ServiceRequestNumber] FROM [sv].[ServiceRequest] WHERE [ServiceRequestId] IN ({0});SELECT @Output")>
        Public Property ServiceRequestId() As String
            Get
                Return GetProperty(_ServiceRequestIdProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_ServiceRequestIdProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Product ID list at position 2; the display SQL joins product codes from [ic].[Product].
        ''' </summary>
        Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Products)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[Product] WHERE [ProductId] IN ({0});SELECT @Output")>
        Public Property Products() As String
            Get
                Return GetProperty(_ProductsProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_ProductsProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Fixed asset ID list at position 3; the attribute ends with a line continuation, unlike
        ''' the others, but applies to the property in the same way.
        ''' </summary>
        Private Shared ReadOnly _FixedAssetsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FixedAssets)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.FixedAssetCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [fa].[FixedAsset] WHERE [FixedAssetId] IN ({0});SELECT @Output")> _
        Public Property FixedAssets() As String
            Get
                Return GetProperty(_FixedAssetsProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_FixedAssetsProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Status ID list at position 4, with codes read from [cm].[Status].
        ''' </summary>
        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Status)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.StatusCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Status] WHERE [StatusId] IN ({0});SELECT @Output")>
        Public Property Status() As String
            Get
                Return GetProperty(_StatusProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_StatusProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Priority ID list at position 5, with codes read from [cm].[Priority].
        ''' </summary>
        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Priority)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.PriorityCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Priority] WHERE [PriorityId] IN ({0});SELECT @Output")>
        Public Property Priority() As String
            Get
                Return GetProperty(_PriorityProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_PriorityProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Department ID list at position 6; it is added to the command after Area, which is
        ''' harmless because parameters are matched by name.
        ''' </summary>
        Private Shared ReadOnly _DepartmentProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Department)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.DepartmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[Department] WHERE [DepartmentId] IN ({0});SELECT @Output")>
        Public Property Department() As String
            Get
                Return GetProperty(_DepartmentProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_DepartmentProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _AreaProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Area)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AreaCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[Area] WHERE [AreaId] IN ({0});SELECT @Output")>
        Public Property Area() As String
            Get
                Return GetProperty(_AreaProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_AreaProperty, Value)
            End Set
        End Property


#End Region

#End Region

#End Region

#Region " Report Methods "
        ''' <summary>
        ''' Write-only override that routes an incoming ID string into ServiceRequestId through its
        ''' setter, so the normal property checks still apply.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal Value As String)
                Me.ServiceRequestId = Value
            End Set
        End Property

        ''' <summary>
        ''' Builds the command by hand on the company connection instead of through a report command
        ''' helper, so it must set the stored procedure type and name itself.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmdGet = cm.Connection.CreateCommand
                    ' Without StoredProcedure, the bracketed procedure name would be sent as
                    ' command text and the named parameters would not bind to the procedure's
                    ' arguments.
                    cmdGet.CommandType = CommandType.StoredProcedure
                    cmdGet.CommandText = "[rpt].[ServiceRequestCard]"

                    ' Every filter, including Area and Department, is sent as a table parameter
                    ' built from its ID list string.
                    cmdGet.Parameters.AddTableParameter("@ServiceRequestId", Me.ServiceRequestId)
                    cmdGet.Parameters.AddTableParameter("@ProductId", Me.Products)
                    cmdGet.Parameters.AddTableParameter("@FixedAssetId", Me.FixedAssets)
                    cmdGet.Parameters.AddTableParameter("@StatusId", Me.Status)
                    cmdGet.Parameters.AddTableParameter("@PriorityId", Me.Priority)
                    cmdGet.Parameters.AddTableParameter("@AreaId", Me.Area)
                    cmdGet.Parameters.AddTableParameter("@DepartmentId", Me.Department)

                    ' Names the eight loaded tables in the order the procedure's results are
                    ' expected to arrive. The template uses these names, so adding a result set
                    ' means adding its name at the matching place.
                    Return LoadDataSet(cmdGet, New String() {"Company", "ServiceRequest", "ServiceItemExpanded", "ServiceItemRequestExpanded","ServiceActionExpanded", "ServiceActionLineExpanded","ResourceExpanded", "CustomerExpanded"})
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Passes the title "Service Requests Card" and the caller's template name to the base
        ''' GetObject.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As ServiceRequestCardReportPlatform
            Return ReportingBusinessBase(Of ServiceRequestCardReportPlatform).GetObject("Service Requests Card", defaultTemplate)
        End Function


#End Region

    End Class

End Namespace
