' Supplies the data for the tax code list report from the [rpt].[TaxCodeList] stored procedure.
' GetReport obtains an instance for the Tax Codes report with the given template, and the
' inherited SourceList setter stores the selected ids in TaxCodeId. IncludeInactive is a filter
' exposed through the ReportParameter attribute. GetReportData sends both values as parameters and
' returns the loaded DataSet.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient

Namespace Reporting.Common
    ''' <summary>
    ''' Tax code selection, with filters for includeInactive.
    ''' </summary>
    <Serializable()>
    Public Class TaxCodeListReportPlatform
        Inherits ReportingBusinessBase(Of TaxCodeListReportPlatform)

#Region " Business Methods "

        Private Shared ReadOnly _TaxCodeIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeId)
        Public Property TaxCodeId() As String
            Get
                Return GetProperty(_TaxCodeIdProperty)
            End Get
            Set(value As String)
                SetProperty(_TaxCodeIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' Shown as a check box filter. If it is left unset, the managed Boolean is False and the
        ''' procedure receives 0.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering)>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The base class sets this write-only property; the value lands in TaxCodeId, which is the
        ''' only place it can be read.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(value As String)
                Me.TaxCodeId = value
            End Set
        End Property

        Public Shared Function GetReport(ByVal defaultTemplate As String) As TaxCodeListReportPlatform
            Return GetObject("Tax Codes", defaultTemplate)
        End Function
        Public Overrides Function GetReportData() As System.Data.DataSet

            Dim result As DataSet

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[TaxCodeList]")
                    ' TaxCodeId goes to the AddTableParameter extension unchanged. IncludeInactive
                    ' goes through AddWithValue, which infers a bit parameter from the Boolean.
                    cmd.Parameters.AddTableParameter("@TaxCodeId", Me.TaxCodeId)
                    cmd.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)

                    result = Me.LoadDataSet(cmd, "Company", "TaxCode")

                End Using
            End Using

            Return result

        End Function
#End Region

    End Class


End Namespace
