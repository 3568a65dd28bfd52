Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Reporting.JobCosting

  ''' <summary>
  ''' Timesheet report for one transaction. The constructor is private, so instances come from
  ''' GetReport.
  ''' </summary>
  <Serializable()>
  Public Class TimeSheetReportPlatform
    Inherits ReportingBusinessBase(Of TimeSheetReportPlatform)
    Implements ITransactionReporting

#Region " Business Methods "
    ''' <summary>
    ''' TransactionId is a CSLA managed property, so reads and writes go through GetProperty and
    ''' SetProperty rather than a private backing field.
    ''' </summary>
    Private Shared ReadOnly TransactionIdProperty As PropertyInfo(Of Integer) =
    RegisterProperty(Of Integer)(Function(d) d.TransactionId)
    Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
      Get
        Return GetProperty(TransactionIdProperty)
      End Get
      Set(ByVal Value As Integer)
        SetProperty(TransactionIdProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly TransactionTypeProperty As PropertyInfo(Of TransactionType) =
    RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)
    Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
      Get
        Return GetProperty(TransactionTypeProperty)
      End Get
      Set(ByVal Value As TransactionType)
        SetProperty(TransactionTypeProperty, Value)
      End Set
    End Property
#End Region
#Region " Constructors "

    Private Sub New()
    End Sub

#End Region


#Region " Factory Methods "


    ''' <summary>
    ''' Passes the caller's template through unchanged, paired with the fixed report name
    ''' "TimeSheet", to the inherited GetObject.
    ''' </summary>
    Public Shared Function GetReport(ByVal defaultTemplate As String) As TimeSheetReportPlatform

      Return GetObject("TimeSheet", defaultTemplate)

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads TransactionId only, so callers must set it before asking for data. An unset Integer
    ''' property reads as 0, which then goes to the procedure as the timesheet id.
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet

      ' Return inside both Using blocks still disposes the command and then the connection
      ' manager, after LoadDataSet has filled the DataSet.
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ' The command is bound to ctx.Connection, so it must be created inside the outer Using and
        ' disposed before it.
        Using cmd = ConnectionManager.CreateReportCommand(ctx.Connection, "[rpt].[TimeSheet]")
          ' TransactionId is sent as @TimeSheetId. TransactionType is not sent to the procedure.
          cmd.Parameters.AddWithValue("@TimeSheetId", TransactionId)

          ' The procedure's results are loaded into these eight tables, starting with Company and
          ' TimeSheet.
          Return LoadDataSet(cmd, "Company", "TimeSheet", "TimeSheetLine", "StaffTable", "JobTable", "ServiceRequestTable", "LabourRateTable", "LabourTypeTable")
        End Using
      End Using
    End Function

#End Region

  End Class

End Namespace
