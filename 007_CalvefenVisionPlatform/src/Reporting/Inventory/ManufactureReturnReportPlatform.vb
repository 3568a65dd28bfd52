' Builds the data set for one manufacture-return report. A caller gets an instance through
' GetReport and sets TransactionId to the return being printed. GetReportData then runs a single
' stored procedure keyed on that id and loads everything it returns.
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Reporting.Inventory

    <Serializable()> _
    Public Class ManufactureReturnReportPlatform
        Inherits ReportingBusinessBase(Of ManufactureReturnReportPlatform)
        Implements ITransactionReporting


#Region " Properties "

        ''' <summary>
        ''' Registered CSLA property holding the return's id. It is the only value GetReportData
        ''' sends to the database, so it has to be set before the data is requested.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return MyBase.GetProperty(_TransactionIdProperty)
            End Get
            Set(ByVal value As Integer)
                MyBase.SetProperty(_TransactionIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)
        Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return MyBase.GetProperty(_TransactionTypeProperty)
            End Get
            Set(ByVal value As TransactionType)
                MyBase.SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' force use of factory methods
        End Sub

        ''' <summary>
        ''' The constructor is private, so instances are created through the base GetObject, using
        ''' the fixed report name "Manufacture Return" and the caller's template.
        ''' </summary>
        Public Shared Function GetReport(defaultTemplate As String) As ManufactureReturnReportPlatform
            Return GetObject("Manufacture Return", defaultTemplate)
        End Function

#End Region

#Region " Methods "
        Public Overrides Function GetReportData() As DataSet

            ' The Using block disposes both the connection manager and the command when it ends,
            ' after the data set has been filled.
            Using cnCompany As ConnectionManager(Of SqlConnection) = GetCompanyManager(ConnectionType.Platform), _
                  cmd As SqlCommand = Core.Data.ConnectionManager.CreateReportCommand(cnCompany.Connection, "[rpt].[ManufactureReturn]")

                ' TransactionId is passed as the procedure's @ManufactureReturnId.
                cmd.Parameters.AddWithValue("@ManufactureReturnId", TransactionId)

                ' LoadDataSet receives the command and eleven table names in a fixed sequence,
                ' from Company through ProductBinsExpanded.
                Return LoadDataSet(cmd, "Company", "ManufactureReturn", _
                                   "ManufactureReturnLine", "Assemblies", "ComponentTable", _
                                    "RecipeTable", "ProductPicture", "MaterialTable", _
                                    "SerialNumberTable", "LotNumberTable", "ProductBinsExpanded")
            End Using

        End Function

#End Region


    End Class

End Namespace
