' Defines the parameter object for printing a single job journal. The journal is identified by
' TransactionId, which together with TransactionType satisfies ITransactionReporting. Instances
' come only from GetReport, because the constructor is private. GetReportData sends only
' TransactionId, as @JobJournalId, and loads the results into a four-table DataSet.
Imports Csla

Namespace Reporting.JobCosting

	<Serializable()> _
	Public Class JobJournalReportPlatform : Inherits ReportingBusinessBase(Of JobJournalReportPlatform)

		Implements ITransactionReporting

#Region " Properties "

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
		''' <summary>
		''' Gets or sets the Journal ID.
		''' </summary>
		<ReportParameter("Telerik.WinControls.UI.RadSpinEditor", ParameterControlCategory.Filtering)> _
		Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
			Get
				Return GetProperty(_TransactionIdProperty)
			End Get
			Set(ByVal value As Integer)
				SetProperty(_TransactionIdProperty, value)
			End Set
		End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Platform.Core.Enumerations.TransactionType) = RegisterProperty(Of Platform.Core.Enumerations.TransactionType)(Function(c) c.TransactionType)
        ''' <summary>
        ''' Required by ITransactionReporting; GetReportData never reads it.
        ''' </summary>
        Public Property TransactionType() As Platform.Core.Enumerations.TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(value As Platform.Core.Enumerations.TransactionType)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Private so callers must go through GetReport, which resolves the object by report title
        ''' and template.
        ''' </summary>
        Private Sub New()
            ' Ensure that noone attempts to create a new instance.
        End Sub

#End Region

#Region " Factory Methods "

		''' <summary>
		''' Factory method. Loads a <see cref="JobJournalReportPlatform" /> object from the database.
		''' </summary>
		''' <returns>A reference to the fetched <see cref="JobJournalReportPlatform" /> object.</returns>
		Public Shared Function GetReport(ByVal defualtTemplate As String) As JobJournalReportPlatform
            ' Looks the report up under the title "Job Journal" with the given template.
            Return GetObject("Job Journal", defualtTemplate)
		End Function

#End Region

#Region " Data Methods "

		''' <summary>
		''' Returns the data associated with the report.
		''' </summary>
		Public Overrides Function GetReportData() As DataSet

            ' Opens the platform company connection and the "[rpt].[JobJournal]" report command,
            ' both disposed by their Using blocks.
            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[JobJournal]")
					cmd.Parameters.AddWithValue("@JobJournalId", Me.TransactionId)
                    ' The four table names are passed in this order; layouts that bind to them
                    ' rely on these exact names.
                    Return LoadDataSet(cmd, "Company", "Journal", "JournalLine", "JobTable")
                End Using

            End Using
        End Function

#End Region

	End Class

End Namespace
