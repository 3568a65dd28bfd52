Imports System
Imports System.ComponentModel
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations


Namespace Reporting.Debtors

	''' <summary>
	''' Provides Report functionality for <see cref="SalesPickPlatform"/> 
	''' Transaction object. It contains methods to interact with the report template, retrive parameter 
	''' and filter information and Retrive Report Data.
	''' </summary>

	<Serializable()>
	Public Class SalesPickReportPlatform
		Inherits ReportingBusinessBase(Of SalesPickReportPlatform)
		Implements ITransactionReporting


#Region " Properties "


		''' <summary>
		''' Gets and sets the <see cref="ID" /> of the <see cref="SalesPickPlatform">SalesPickPlatform
		''' </see> to be printed.
		''' </summary>
		''' <value>Type <see cref="Int32" /> containing <see cref="SalesPickPlatform.ID">SalesPickPlatform.ID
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
		''' instance exists, so this order is harmless.
		''' </summary>
		Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)

		''' <summary>
		''' Gets and sets the <see cref="TransactionType" /> enumerator 
		''' of the <see cref="Wms.Pick.SalesPickPlatform">SalesPickPlatform</see> to be printed.
		''' </summary>
		''' <value>Type <see cref="TransactionType" /> containing 
		''' <see cref="Wms.Pick.SalesPickPlatform.TransactionType">SalesPickPlatform.TransactionType</see></value>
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


		Public Shared Function GetReport(ByVal defaultTemplate As String) As SalesPickReportPlatform
			Return GetObject("Sales Pick", defaultTemplate)
		End Function

		Public Sub New()
			MyBase.New()

			' Rules are checked once at creation, so the object's validity reflects its initial
			' values before any property is set.
			ValidationRules.CheckRules()
		End Sub

#End Region

#Region " Reporting Methods "
		''' <summary>
		''' Creates and runs the Sales Pick report command.
		''' </summary>
		''' <returns>DataSet with Picking Slip contents.</returns>
		Public Overrides Function GetReportData() As DataSet

			Using cm As ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

				Using command As System.Data.SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(cm.Connection,
					"[rpt].[SalesPick]")
					' Only the id selects the picking slip. TransactionType is not sent to
					' [rpt].[SalesPick].
					command.Parameters.AddWithValue("@SalesPickId", TransactionId)

					' Twelve table names. Their count and order must stay in step with the result
					' sets the procedure returns.
					Return LoadDataSet(command, "Company", "SalesPick", "SalesPickLineExpanded", "SalesOrderExpanded",
														 "SalesOrderlineExpanded",
														 "CustomerExpanded", "ProductExpanded", "RecipeExpanded",
														 "MaterialExpanded", "BarcodeExpanded", "PictureExpanded",
														 "ProductBinsExpanded")

				End Using
			End Using

		End Function

#End Region

	End Class

End Namespace
