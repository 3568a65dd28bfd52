' Builds the Service Models report, which filters on a service-model id and an include-inactive
' flag held as CSLA managed properties. The id property is registered with an explicit owner type
' and a literal name, while the flag uses the lambda form. SourceList feeds the id filter.
' GetReportData sends both values to the [rpt].[ServiceModelList] stored procedure and loads seven
' named tables into a DataSet.
#Region " Imports "

Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

#End Region

Namespace Reporting.Service

    <Serializable()>
    Public Class ServiceModelListReportPlatform : Inherits ReportingBusinessBase(Of ServiceModelListReportPlatform)

#Region " Private Fields "

        ''Inherited Version failed due to OData Report Build Failure
        Private Shared ReadOnly _ServiceModelIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(ServiceModelListReportPlatform), New PropertyInfo(Of String)("ServiceModelId"))
        ''' <summary>
        ''' Lambda registration, so this managed property is named after IncludeInactive.
        ''' </summary>
        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)

#End Region

#Region " Properites "

        ''Inherited Version failed due to OData Report Build Failure
        Public Overloads Property ServiceModelId As String
            Get
                ' Reads through the field registered under the literal name "ServiceModelId", so
                ' that string and this property's name have to stay identical for the
                ' managed-property lookup to match.
                Return GetProperty(_ServiceModelIdProperty)
            End Get
            Set(value As String)
                SetProperty(_ServiceModelIdProperty, value)
            End Set
        End Property

        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering)>
        Public Property IncludeInactive As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                ServiceModelId = value
            End Set
        End Property

#End Region

#Region " Report-Specific Public Methods "

        Public Shared Function GetReport(ByVal defaultTemplate As String) As ServiceModelListReportPlatform
            Return GetObject("Service Models", defaultTemplate)
        End Function

#End Region

#Region " Report Implementation"

        Public Overrides Function GetReportData() As DataSet
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' This command is created straight from the connection, so it has to be marked as
                ' a stored procedure and given its text by hand before the parameters are added.
                Using cm = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[rpt].[ServiceModelList]"

                    'Parameters
                    cm.Parameters.AddTableParameter("@ServiceModelId", ServiceModelId)
                    cm.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    ' Seven table names are passed in this order, starting with "Company" and
                    ' "ServiceModel". The command and the connection manager are disposed when the
                    ' Using blocks end, even on this Return.
                    Return LoadDataSet(cm, "Company", "ServiceModel", "BulletinTable", "ErrorTable", "ProductTable", "ContractTable", "MeterTable")
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
