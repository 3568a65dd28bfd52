' Loads a financial summary for one service request as a child object, from one stored procedure
' that returns seven result sets read in a fixed order. The sets are the request id, outstanding
' transactions as at a date, outstanding transactions, outstanding orders, a last-cost row, a
' last-invoice row and aged balances. Each list-typed property is built by handing the shared
' reader to that list's GetList, so each list must read exactly its own result set. LastCost and
' LastInvoice are formatted display strings that stay "None" when their result set is empty.
' CanAccess checks the current principal against this type's full name.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Exception

Namespace Service.Enquiry


<Serializable()> _
Public NotInheritable Class ServiceRequestFinancialInfo
    Inherits CalvefenReadOnlyBase(Of ServiceRequestFinancialInfo)

#Region " Properties "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' The registered default "None" remains whenever the last-cost result set returns no row.
    ''' LastInvoice below follows the same rule.
    ''' </summary>
    Private Shared ReadOnly _LastCostProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastCost, "Last Cost", "None")
    Public ReadOnly Property LastCost As String
        Get
            Return GetProperty(_LastCostProperty)
        End Get
    End Property

    Private Shared ReadOnly _LastInvoiceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastInvoice, "Last Invoice", "None")
    Public ReadOnly Property LastInvoice As String
        Get
            Return GetProperty(_LastInvoiceProperty)
        End Get
    End Property

    Private Shared ReadOnly _OutstandingsAsAtProperty As PropertyInfo(Of OutstandingTransactionInfoList) = RegisterProperty(Of OutstandingTransactionInfoList)(Function(c) c.OutstandingsAsAt)
    Public ReadOnly Property OutstandingsAsAt() As OutstandingTransactionInfoList
        Get
            Return GetProperty(_OutstandingsAsAtProperty)
        End Get
    End Property

    Private Shared ReadOnly _OutstandingsProperty As PropertyInfo(Of OutstandingTransactionInfoList) = RegisterProperty(Of OutstandingTransactionInfoList)(Function(c) c.Outstandings)
    Public ReadOnly Property Outstandings() As OutstandingTransactionInfoList
        Get
            Return GetProperty(_OutstandingsProperty)
        End Get
    End Property

    Private Shared ReadOnly _OutstandingOrdersProperty As PropertyInfo(Of OutstandingOrderInfoList) = RegisterProperty(Of OutstandingOrderInfoList)(Function(c) c.OutstandingOrders)
    Public ReadOnly Property OutstandingOrders() As OutstandingOrderInfoList
        Get
            Return GetProperty(_OutstandingOrdersProperty)
        End Get
    End Property

    Private Shared ReadOnly _AgedBalancesProperty As PropertyInfo(Of AgedBalanceInfoList) = RegisterProperty(Of AgedBalanceInfoList)(Function(c) c.AgedBalances)
    Public ReadOnly Property AgedBalances() As AgedBalanceInfoList
        Get
            Return GetProperty(_AgedBalancesProperty)
        End Get
    End Property

#End Region

#Region " Business Methods "

    Private Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function GetObject(serviceRequestId As Integer) As ServiceRequestFinancialInfo

        ' FetchChild runs Child_Fetch directly, so this object is meant to be loaded inside a
        ' parent's data access. The factory is Friend, so only code in this assembly can create
        ' it.
        Return DataPortal.FetchChild(Of ServiceRequestFinancialInfo)(serviceRequestId)

    End Function

#End Region

#Region " Authorisation "

    Public Shared Function CanAccess() As Boolean

        ' Permission is looked up by this type's full name, so renaming or moving the class
        ' changes which permission applies.
        Return Principal.CurrentPrincipal().CanAccessObject(GetType(ServiceRequestFinancialInfo).FullName)

    End Function

#End Region

#Region " Data Access "

    Private Overloads Sub Child_Fetch(serviceRequestId As Integer)

        Using cnn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cnn.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                ' The extended timeout allows for the seven result sets this procedure produces.
                cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut
                cmd.CommandText = "[sv].[getServiceRequestFinancial]"
                cmd.Parameters.AddWithValue("@ServiceRequestId", serviceRequestId)
                ' The processing date is the system date from the user defaults, not the machine
                ' clock, so the outstanding figures follow that configured date.
                cmd.Parameters.AddWithValue("@ProcessingDate", UserDefaultManager.GetManager.CM.SystemDate)
                Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With reader
                        ' Get Service Request Id
                        If Not .Read Then
                            ' An empty first result set means no such service request exists.
                            ' Nothing else is loaded in that case.
                            Throw New DoesNotExistException(GetType(ServiceRequest))
                        End If
                        LoadProperty(_IdProperty, .GetInteger("ServiceRequestId"))

                        ' Get Outstanding as at.
                        .NextResult()
                        ' Id is loaded before this line so each list receives the request id. The
                        ' reader is positioned at the start of the list's own result set.
                        LoadProperty(_OutstandingsAsAtProperty, OutstandingTransactionInfoList.GetList(Id, reader))

                        ' Get Outstandings
                        .NextResult()
                        LoadProperty(_OutstandingsProperty, OutstandingTransactionInfoList.GetList(Id, reader))

                        ' Get List of Outstanding Orders
                        .NextResult()
                        LoadProperty(_OutstandingOrdersProperty, OutstandingOrderInfoList.GetList(Id, reader))

                        ' Get Last Cost Information.
                        .NextResult()
                        If reader.Read Then
                            ' Cost is Debit minus Credit. For example, Debit 150 and Credit 30
                            ' give 120, which is formatted as currency with the company's number
                            ' format and shown after the reference and the short date.
                            LoadProperty(_LastCostProperty, String.Format("{0} on {1} for {2}", .GetString("Reference"), String.Format("{0:d}", .GetDateTime("TransactionDate")), (.GetDecimal("Debit") - .GetDecimal("Credit")).ToString("c", UserDefaultManager.GetManager.CM.Currency.NumberFormat)))
                        End If

                        ' Get Last Invoice Information.
                        .NextResult()
                        If reader.Read Then
                            ' The invoice amount is Credit minus Debit, the opposite sign to cost.
                            ' For example, Credit 200 and Debit 20 give 180.
                            LoadProperty(_LastInvoiceProperty, String.Format("{0} on {1} for {2}", .GetString("Reference"), String.Format("{0:d}", .GetDateTime("TransactionDate")), (.GetDecimal("Credit") - .GetDecimal("Debit")).ToString("c", UserDefaultManager.GetManager.CM.Currency.NumberFormat)))
                        End If

                        ' Get Aged balances data.
                        .NextResult()
                        ' Aged balances come from the seventh and last result set, so they depend
                        ' on every earlier set being fully consumed.
                        LoadProperty(_AgedBalancesProperty, AgedBalanceInfoList.GetList(Id, reader))

                    End With
                End Using
            End Using
        End Using

    End Sub

#End Region

End Class


End Namespace
