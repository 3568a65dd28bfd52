' Holds the criteria for a sales representative list report: an optional set of representative ids
' and a flag for including inactive ones. The ids usually arrive through SourceList. Only the flag
' is exposed as an editor control, with a check box in the Filtering category. GetReportData sends
' both values to the sales representative list procedure and loads three named tables from the
' result.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Reporting

Namespace Reporting.Debtors

    <Serializable()> Public Class SalesRepresentativeListReportPlatform : Inherits ReportingBusinessBase(Of SalesRepresentativeListReportPlatform)

#Region " Properties and Methods ( Data Portal ) "

#Region " Criteria Properties "

        ''' <summary>
        ''' Has no ReportParameter attribute, so it is not edited on the criteria form; it is filled
        ''' directly or through SourceList.
        ''' </summary>
        Private Shared ReadOnly _SalesRepresentativeIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeId)
        Public Property SalesRepresentativeId() As String
            Get
                Return GetProperty(_SalesRepresentativeIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SalesRepresentativeIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' Unlike the customer report, no position number is given here, only the control type and
        ''' the category.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering)>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Write-only bridge that copies a supplied source list into SalesRepresentativeId, so the
        ''' report can be limited to those representatives.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                SalesRepresentativeId = value
            End Set
        End Property

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Get the criteria object
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As SalesRepresentativeListReportPlatform
            ' Passes the fixed name "Sales Representatives" and the caller's template to the
            ' inherited GetObject.
            Return GetObject("Sales Representatives", defaultTemplate)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        '''  Loads the criteria's data from the database
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet

            ' The Using blocks release the command and the connection manager after LoadDataSet
            ' returns, even though Return leaves from inside them.
            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ConnectionManager.CreateReportCommand(manager.Connection, "[rpt].[SalesRepresentativeList]")
                    ' The id string goes through AddTableParameter, while the Boolean flag below
                    ' is sent as a scalar value.
                    command.Parameters.AddTableParameter("@SalesRepresentativeId", SalesRepresentativeId)
                    command.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    ' Names the results "Company", "SalesRepresentative" and
                    ' "SalesRepresentativeCommission" for LoadDataSet.
                    Return LoadDataSet(command, New String() {"Company", "SalesRepresentative", "SalesRepresentativeCommission"})
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
