' Describes the Unit of Measurements list report. Its shape matches the structure types report: a
' SourceList override stores the incoming selection in UnitOfMeasurementId, and a check box
' decides whether inactive units appear. GetReportData sends both values to
' [rpt].[UnitOfMeasurements] over a platform company connection and returns the Company and
' UnitOfMeasurements tables. No constructor seeds defaults.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Inventory
    <Serializable()> _
    Public Class UnitOfMeasurementsReportPlatform : Inherits ReportingBusinessBase(Of UnitOfMeasurementsReportPlatform)

#Region " Business Properties and Methods "

#Region " Properties "

        ''' <summary>
        ''' This property is registered under the name string "StatusId", not its own property name.
        ''' Anything that looks it up by name will find it under that string.
        ''' </summary>
        Private Shared ReadOnly _UnitOfMeasurementIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(UnitOfMeasurementsReportPlatform), New PropertyInfo(Of String)("StatusId"))
        Public Property UnitOfMeasurementId() As String
            Get
                Return GetProperty(_UnitOfMeasurementIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_UnitOfMeasurementIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' The only editor this report describes, at position 0 under Filtering, with no lookup
        ''' SQL.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0, "")> _
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                Me.UnitOfMeasurementId = value
            End Set
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' "Unit of Measurements" is the fixed report name passed to GetObject with the template.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As UnitOfMeasurementsReportPlatform
            Return ReportingBusinessBase(Of UnitOfMeasurementsReportPlatform).GetObject("Unit of Measurements", defaultTemplate)
        End Function


#End Region

#End Region

#Region " Reporting Overrides "

        ''' <summary>
        ''' Retrieve the <see cref="DataSet"/> that represents the information that will
        ''' be included in this report.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            ' Nested Using blocks dispose the command before the connection, even when LoadDataSet
            ' throws.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = Core.Data.ConnectionManager.CreateReportCommand(ctx.Connection, "[rpt].[UnitOfMeasurements]")
                    ' The ID list goes through AddTableParameter, and the Boolean goes through
                    ' AddWithValue.
                    cmd.Parameters.AddTableParameter("@UnitOfMeasurementId", Me.UnitOfMeasurementId)
                    cmd.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)
                    Return LoadDataSet(cmd, "Company", "UnitOfMeasurements")
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
