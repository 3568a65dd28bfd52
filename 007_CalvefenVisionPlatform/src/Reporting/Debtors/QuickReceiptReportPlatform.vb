Imports System
Imports System.ComponentModel
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common

Namespace Reporting.Debtors

	''' <summary>
	''' Provides Report functionality for <see cref="QuickReceiptPlatform">QuickReceiptPlatform</see> 
	''' Transaction object. It contains methods to interact with the report template, retrive parameter 
	''' and filter information and Retrive Report Data.
	''' </summary>

	<Serializable()>
	Public Class QuickReceiptReportPlatform
		Inherits ReportingBusinessBase(Of QuickReceiptReportPlatform)
		Implements ITransactionReporting


#Region " Properties "


		''' <summary>
		''' Gets and sets the <see cref="ID" /> of the <see cref="QuickReceiptPlatform">QuickReceiptPlatform
		''' </see> to be printed.
		''' </summary>
		''' <value>Type <see cref="Int32" /> containing <see cref="QuickReceiptPlatform.ID">QuickReceiptPlatform.ID
		''' </see></value>
		<Browsable(False)> _
		Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
			Get
				Return GetProperty(_TransactionIdProperty)
			End Get
			Set(ByVal value As Integer)
				SetProperty(_TransactionIdProperty, value)
			End Set
		End Property
		''' <summary>
		''' Registered after the property that uses it. Shared fields are initialized before any
		''' instance exists, so their place in the file has no effect.
		''' </summary>
		Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)

		''' <summary>
		''' Gets and sets the <see cref="TransactionType" /> enumerator 
		''' of the <see cref="QuickReceiptPlatform">QuickReceiptPlatform</see> to be printed.
		''' </summary>
		''' <value>Type <see cref="TransactionType" /> containing 
		''' <see cref="QuickReceiptPlatform.TransactionType">QuickReceiptPlatform.TransactionType</see></value>
		<Browsable(False)> _
		Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
			Get
				Return GetProperty(_TransactionTypeProperty)
			End Get
			Set(ByVal value As TransactionType)
				SetProperty(_TransactionTypeProperty, value)
			End Set
		End Property
		Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)

#End Region

#Region " Constructors & Factory Methods "


		Public Sub New()
		End Sub

		Public Shared Function GetReport(ByVal defaultTemplate As String) As QuickReceiptReportPlatform
			Return GetObject("Quick Receipt", defaultTemplate)
		End Function

#End Region

#Region " Reporting Methods "
		''' <summary>
		''' Creates and runs the Quick Receipt report command.
		''' </summary>
		''' <returns>DataSet with Receipt contents.</returns>
		Public Overrides Function GetReportData() As DataSet

			Using cm As ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

				Using command As System.Data.SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(cm.Connection,
					"[rpt].[QuickReceipt]")
					' Only the id reaches [rpt].[QuickReceipt]. TransactionType is stored but
					' never sent.
					command.Parameters.AddWithValue("@QuickReceiptId", TransactionId)

					' Four table names for the procedure's results. Keep them in step with its
					' result sets.
					Return LoadDataSet(command, "Company", "CustomerTable", "Receipt", "ReceiptLines")

				End Using
			End Using

		End Function

#End Region

	End Class

End Namespace
