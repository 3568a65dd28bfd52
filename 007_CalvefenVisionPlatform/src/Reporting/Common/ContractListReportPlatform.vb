Imports Csla
Imports System.Data.SqlClient
Imports Csla.Data
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

namespace Reporting.Common
''' <summary>
''' Parameters for the contract list report. ContractId carries no ReportParameter attribute, unlike
''' IncludeInactive. It is filled only through SourceList or its own setter.
''' </summary>
<Serializable()> _
Public Class ContractListReportPlatform
    Inherits ReportingBusinessBase(Of ContractListReportPlatform)

#Region "Property Info"
    ''' <summary>
    ''' Backing field for ContractId: GetProperty and SetProperty below read and write through this
    ''' registered PropertyInfo, and the lambda ties it to the ContractId property by name.
    ''' </summary>
    Private Shared ReadOnly _ContractIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ContractId)
    Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
#End Region

#Region "Report Parameter Properties"

    Public Property ContractId As String
        Get
            Return GetProperty(_ContractIdProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_ContractIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Marks IncludeInactive as a report parameter, shown with a DevExpress CheckEdit in the
    ''' Filtering category, so its value can come from the parameter UI.
    ''' </summary>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0)>
    Public Property IncludeInactive As Boolean
        Get
            Return GetProperty(_IncludeInactiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_IncludeInactiveProperty, value)
        End Set
    End Property

#End Region

#Region "Overrides"

    ''' <summary>
    ''' The string assigned here is copied unchanged into ContractId, so a caller's source list
    ''' becomes the contract filter sent to the procedure.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList As String
        Set(value As String)
            Me.ContractId = value
        End Set
    End Property

#End Region

#Region "Construction"
    ''' <summary>
    ''' No defaults are loaded here. IncludeInactive starts False.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Shared Function GetReport(defaultTemplate As String) As ContractListReportPlatform
        ' Builds the instance through the base class's shared GetObject, using the report key
        ' "Contracts" and the caller's default template.
        Return ReportingBusinessBase(Of ContractListReportPlatform).GetObject("Contracts", defaultTemplate)
    End Function
#End Region

#Region "Report Validation"

    Public Overrides Function GetReportData() As DataSet

        ' Both Using blocks dispose the command and connection manager only after LoadDataSet has
        ' returned, so the DataSet is fully filled while the connection is still open.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ContractList]")
                ' ContractId goes through the same table-parameter conversion as the appointment
                ' report filters.
                cmd.Parameters.AddTableParameter("@ContractId", Me.ContractId)
                ' The Boolean is sent as a plain scalar value, unlike ContractId.
                cmd.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)

                ' LoadDataSet gets the four table names Company, Contract,
                ' ContractLabourChargeRate and ContractProductChargeRate alongside the command.
                Return LoadDataSet(cmd, "Company",
                                   "Contract", "ContractLabourChargeRate", "ContractProductChargeRate")
            End Using

        End Using
    End Function

#End Region

End Class
End Namespace
