Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common

Namespace Reporting.JobCosting
    ''' <summary>
    ''' Supplies data for the job credit report from [rpt].[JobCredit], plus the tax invoice
    ''' threshold as a report parameter.
    ''' </summary>
    <Serializable()> _
    Public Class JobCreditReportPlatform
        Inherits ReportingBusinessBase(Of JobCreditReportPlatform)
        Implements ITransactionReporting

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Registers TransactionId with CSLA so that GetProperty and SetProperty can track it.
        ''' GetReportData sends this value as the job credit to load, so it must be set before the
        ''' data is read.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = _
           RegisterProperty(Of Integer)(Function(d As JobCreditReportPlatform) d.TransactionId)
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TransactionIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' TransactionType is kept only for the ITransactionReporting contract. Neither
        ''' GetReportData nor GetParameters in this class reads it.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = _
           RegisterProperty(Of TransactionType)(Function(d As JobCreditReportPlatform) d.TransactionType)
        Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(ByVal value As TransactionType)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' The constructor is private, so callers get an instance through GetReport, which goes
        ''' through the base GetObject.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The report name is fixed as "Job Credit", and only the template varies from call to
        ''' call.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As JobCreditReportPlatform
            Return GetObject("Job Credit", defaultTemplate)
        End Function

        ''' <summary>
        ''' Opens a platform company connection and runs [rpt].[JobCredit]. Both Using blocks
        ''' dispose the command and the manager on exit, even if loading throws.
        ''' </summary>
        Public Overrides Function GetReportData() As System.Data.DataSet
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[JobCredit]")
                    ' TransactionId is sent as the job credit id.
                    cmd.Parameters.AddWithValue("@JobCreditId", Me.TransactionId)

                    ' Six names are given, from Company through PicturesList, one for each table
                    ' the report reads from the returned DataSet.
                    Dim ds As DataSet = LoadDataSet( _
                        cmd, _
                        New String() {"Company", "CustomerTable", "JobTable", "JobCredit", "JobCreditLine", "PicturesList"})

                    Return ds
                End Using
            End Using
        End Function

        Public Overrides Function GetParameters() As System.Collections.Generic.Dictionary(Of String, Object)
            Dim parameters As New Dictionary(Of String, Object)
            parameters = MyBase.GetParameters
            ' The threshold comes from user defaults, not from the credit itself. Dictionary.Add
            ' throws if the base parameters already hold this key.
            parameters.Add("TaxInvoiceDetailsReqdMinValue", UserDefaultManager.GetManager().CM.TaxInvoiceDetailsReqdMinValue)
            ' The caller gets the base parameters plus the single threshold key.
            Return parameters
        End Function

#End Region

    End Class
End Namespace
