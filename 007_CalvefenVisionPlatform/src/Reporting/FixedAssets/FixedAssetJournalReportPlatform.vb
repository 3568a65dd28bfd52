' Loads the data for one fixed asset journal transaction from [rpt].[FixedAssetJournal] and
' returns it as a DataSet. The transaction is identified through the ITransactionReporting
' properties. The constructor is private, so instances come from GetReport through the base
' GetObject. TransactionId is the only value GetReportData sends, as @FixedAssetJournalId.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Reporting.FixedAssets
    <Serializable()> _
    Public Class FixedAssetJournalReportPlatform
        Inherits ReportingBusinessBase(Of FixedAssetJournalReportPlatform)
        Implements ITransactionReporting

#Region " Properties "

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_TransactionIdProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        ''' <summary>
        ''' Required by ITransactionReporting; GetReportData does not read it.
        ''' </summary>
        Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(ByVal Value As TransactionType)
                SetProperty(_TransactionTypeProperty, Value)
            End Set
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private and empty, with no rule check, unlike the constructors of the other two report
        ''' classes.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Factory "

        Public Shared Function GetReport(ByVal defaultTemplate As String) As FixedAssetJournalReportPlatform
            Return GetObject("Fixed Asset Journal", defaultTemplate)
        End Function

#End Region

#Region " Data Access "

        Public Overrides Function GetReportData() As DataSet
            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ConnectionManager.CreateReportCommand(manager.Connection, "[rpt].[FixedAssetJournal]")
                    command.Parameters.AddWithValue("@FixedAssetJournalId", Me.TransactionId)
                    ' Results are loaded under the table names Company, FixedAssetJournal and
                    ' FixedAssetJournalLine. The Using blocks dispose the command and the manager
                    ' after the return value is produced.
                    Return LoadDataSet(command, "Company", "FixedAssetJournal", "FixedAssetJournalLine")
                End Using
            End Using
        End Function

#End Region


    End Class
End Namespace
