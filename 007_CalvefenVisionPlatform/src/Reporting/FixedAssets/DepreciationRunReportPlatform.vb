' Produces the data for a depreciation run report from one stored procedure call. The shared
' GetReport factory asks the reporting base to build the object for the "Depreciation Run" report
' with a caller-supplied template, and the caller then sets TransactionId and TransactionType
' through the ITransactionReporting contract. GetReportData runs [rpt].[DepreciationRun] for that
' id and loads its results into a DataSet. Only TransactionId reaches the procedure;
' TransactionType is held but not sent.
Imports Csla
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Core.Enumerations
Namespace Reporting.FixedAssets
<Serializable()> _
Public Class DepreciationRunReportPlatform
    Inherits ReportingBusinessBase(Of DepreciationRunReportPlatform)
    Implements ITransactionReporting

#Region "Business Methods "

#Region " Properties "

    ''' <summary>
    ''' Identifies the TransactionId property
    ''' </summary>
    Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
    ''' <summary>
    ''' Gets or sets the Transaction Id.
    ''' </summary>
    ''' <value>The current value of the TransactionId property.</value>
    Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
        Get
            Return GetProperty(_TransactionIdProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TransactionIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Registered with CSLA so the value is kept in the managed field store and goes through
    ''' GetProperty and SetProperty like TransactionId.
    ''' </summary>
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
    Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
        Get
            Return GetProperty(_TransactionTypeProperty)
        End Get
        Set(ByVal value As TransactionType)
            SetProperty(_TransactionTypeProperty, value)
        End Set
    End Property

#End Region

#End Region

#Region " Shared Methods "
    ''' <summary>
    ''' Private, so instances come only from GetReport and the base class.
    ''' </summary>
    Private Sub New()
        ' Must use factory method.
    End Sub

    ''' <summary>
    ''' The report name passed here is the key the base uses to find this report, so it must stay in
    ''' step with the name registered elsewhere.
    ''' </summary>
    Public Shared Function GetReport(ByVal defaultTemplate As String) As DepreciationRunReportPlatform
        Return GetObject("Depreciation Run", defaultTemplate)
    End Function


#End Region

#Region " Data Access "

    Public Overrides Function GetReportData() As DataSet
        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[DepreciationRun]")
                ' The interface's TransactionId is sent as the depreciation run id, so a caller
                ' must store the run's id there.
                cmd.Parameters.AddWithValue("@DepreciationRunId", Me.TransactionId)

                ' The three names are handed to LoadDataSet for the tables it fills, so they must
                ' be kept in step with the result sets the procedure returns.
                Return LoadDataSet(cmd, "Company", "DepreciationRun", "DepreciationRunLine")

            End Using
        End Using
    End Function

#End Region

End Class

End Namespace
