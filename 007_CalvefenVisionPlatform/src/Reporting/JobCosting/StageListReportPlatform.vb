' Produces the data and parameters for the stage list report. A value written through SourceList
' becomes StageId. GetReportData sends StageId as a table parameter, together with
' IncludeInactive, to the [rpt].[StageList] stored procedure and loads the results into a DataSet
' under three table names. GetParameters adds a PrintAccounts flag taken from the job costing
' PostByMethod setting.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient

Namespace Reporting.JobCosting

    <Serializable>
    Public Class StageListReportPlatform
        Inherits ReportingBusinessBase(Of StageListReportPlatform)

        ''' <summary>
        ''' Registered by explicit type and name rather than by a lambda, so the string StageId must
        ''' match the property name below.
        ''' </summary>
        Private Shared ReadOnly _StageIdProperty As PropertyInfo(Of String) = Csla.Core.BusinessBase.RegisterProperty(Of String)(GetType(StageListReportPlatform), New PropertyInfo(Of String)("StageId"))

        Public Property StageId As String
            Get
                Return GetProperty(_StageIdProperty)
            End Get
            Set(value As String)
                SetProperty(_StageIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)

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
                StageId = value
            End Set
        End Property

        Public Shared Function GetReport(defaultTemplate As String) As StageListReportPlatform
            Return GetObject("Stages", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As DataSet
            Dim _Result As DataSet

            Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[rpt].[StageList]"

                    ' StageId goes to the procedure as a table parameter, so it has to be set
                    ' through SourceList or StageId before this method runs.
                    cmd.Parameters.AddTableParameter("@StageId", StageId)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                    _Result = LoadDataSet(cmd, New String() {"Company", "JobStage", "PostingAccount"})
                End Using
            End Using

            Return _Result
        End Function

        Public Overrides Function GetParameters() As Dictionary(Of String, Object)
            Dim _Result As Dictionary(Of String, Object) = MyBase.GetParameters()

            Dim _JobPostingMethod As JobPostByMethod = DefaultManager.GetManager().JC.PostByMethod
            ' HasFlag is true when every bit of Stage is set. A method combining Stage with
            ' another flag still prints accounts, while one without Stage does not.
            Dim _PrintAccounts As Boolean = _JobPostingMethod.HasFlag(JobPostByMethod.Stage)
            ' Dictionary.Add throws if the dictionary returned by the base already holds a
            ' PrintAccounts key.
            _Result.Add("PrintAccounts", _PrintAccounts)

            Return _Result
        End Function

    End Class

End Namespace
