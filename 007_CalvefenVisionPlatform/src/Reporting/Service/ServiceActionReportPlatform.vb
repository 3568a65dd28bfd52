Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Reporting.Service
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Namespace Reporting.Service

    ''' <summary>
    ''' Prints one service action. TransactionId and TransactionType come through
    ''' ITransactionReporting, but only TransactionId is read when fetching data.
    ''' </summary>
    <Serializable()> _
    Public Class ServiceActionReportPlatform
        Inherits ReportingBusinessBase(Of ServiceActionReportPlatform)
        Implements ITransactionReporting


#Region " Business Methods "

        ''' <summary>
        ''' Identifier
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                ' GetProperty reads from the field registered above rather than from a backing
                ' variable, so the getter and setter share state only through
                ' _TransactionIdProperty.
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_TransactionIdProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' The lambda names the property, so RegisterProperty picks up the name from the code
        ''' itself and keeps the registration in step if the property is renamed.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)
        ''' <summary>
        ''' Stored and exposed for ITransactionReporting callers, but any value set here leaves
        ''' GetReportData's fixed procedure name and parameter unchanged.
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

#Region " Factory Methods "


        Public Sub New()
            ' No property is loaded first, so the rules run against the type defaults.
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Loads the report object named "Service Actions" with the given template.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As ServiceActionReportPlatform
            ' Only the report name and template go to GetObject; TransactionId is not passed here,
            ' so callers set it on the returned object before GetReportData runs.
            Return ReportingBusinessBase(Of ServiceActionReportPlatform).GetObject("Service Actions", defaultTemplate)
        End Function

#End Region

#Region " Report Methods "
        ''' <summary>
        ''' Fetches one action from [rpt].[ServiceAction] and loads its results under the seventeen
        ''' names listed.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            ' The nested Using blocks dispose the command and then the connection manager when
            ' Return leaves them, whether LoadDataSet succeeds or throws, so all rows must already
            ' be in the returned DataSet by then.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmdGet = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ServiceAction]")
                    ' AddWithValue infers the SQL type from the Integer, and the name must match
                    ' the procedure's parameter exactly or the call fails at run time.
                    cmdGet.Parameters.AddWithValue("@ServiceActionId", Me.TransactionId)

                    ' Beside the shared names, this list adds SerialNumbersTable, LotNumbersTable
                    ' and BarcodeTable, and it has no ServiceItemExpanded or AssemblyTable, unlike
                    ' the quote report.
                    Return LoadDataSet(cmdGet, New String() {"Company", "ServiceAction", "ServiceActionLineExpanded",
                                                             "ServiceRequestExpanded",
                                                             "ProductExpanded",
                                                             "StaffExpanded",
                                                             "SupplierExpanded",
                                                             "PictureExpanded",
                                                             "AccountExpanded",
                                                             "CustomerExpanded",
                                                             "MeterExpanded",
                                                             "SerialNumbersTable",
                                                             "LotNumbersTable",
                                                             "RecipeTable",
                                                             "MaterialTable",
                                                             "BarcodeTable",
                                                             "ProductBinsExpanded"})
                End Using
            End Using
        End Function
#End Region

    End Class

End Namespace
