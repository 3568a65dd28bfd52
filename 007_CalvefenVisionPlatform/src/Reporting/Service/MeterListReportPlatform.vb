' Builds the data set for the meters report from a meter selection and an include-inactive flag,
' both sent to the [rpt].[MeterList] stored procedure. GetReport opens the report under the
' "Meters" name through the inherited GetObject. The meter selection arrives through the
' write-only SourceList override, which copies its string into MeterId. IncludeInactive is exposed
' as a check-box filter. GetReportData reads both properties when it runs, so they must be set
' first.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Reflection
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Service

    <Serializable()>
    Public Class MeterListReportPlatform
        Inherits ReportingBusinessBase(Of MeterListReportPlatform)

#Region " Business Methods "
        ''' <summary>
        ''' MeterId has no ReportParameter attribute, so it is set only through SourceList or by
        ''' direct assignment.
        ''' </summary>
        Private Shared ReadOnly _MeterIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MeterId)
        Public Property MeterId() As String
            Get
                Return GetProperty(_MeterIdProperty)
            End Get
            Set(value As String)
                SetProperty(_MeterIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' Exposes the flag as a filtering parameter shown in a check-box editor.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0, "")>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Overrides the base list hook and stores the incoming string unchanged in MeterId; a
        ''' later assignment to either member replaces the earlier one.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                Me.MeterId = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike the transaction reports, this constructor does not run validation rules.
        ''' </summary>
        Public Sub New()

        End Sub
#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Returns selected <see cref="MeterListReportPlatform"/> object.
        ''' </summary>
        ''' <param name="defaultTemplate">Default template name. Can be empty or nothing.</param>
        ''' <returns>Newly created object.</returns>
        Public Shared Function GetReport(defaultTemplate As String) As MeterListReportPlatform
            Return GetObject("Meters", defaultTemplate)
        End Function

#End Region

#Region " Data Access "

        Public Overrides Function GetReportData() As DataSet
            Using connMgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The Using blocks dispose the command and the connection manager once the Return
                ' has its data set.
                Using cmd As SqlCommand = ConnectionManager.CreateReportCommand(connMgr.Connection, "[rpt].[MeterList]")
                    ' The meter string is sent through the AddTableParameter extension rather than
                    ' as a plain scalar value.
                    cmd.Parameters.AddTableParameter("@MeterId", Me.MeterId)
                    ' Passes the Boolean as is, so False (its default) is sent when the check box
                    ' is never touched.
                    cmd.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)
                    ' The result is loaded under the company, meter and meter charge break table
                    ' names.
                    Return LoadDataSet(cmd, {"Company", "Meter", "MeterChargeBreak"})
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
