' Checks whether a customer already has outstanding sales order lines for a given account,
' product, job, service request or structured product, and provides a sales enquiry that loads its
' header and line lists lazily. The private command is built with the customer, the line's target
' id and type, and a list of order ids to skip. Running it through the data portal calls a stored
' procedure and fills Exists and a readable Message, with one sentence per outstanding row.
' SaleHistory is fetched by id only. Its two lists stay unloaded until first read, and
' InvalidateData clears them so the next read queries again.
Imports System.Data.SqlClient
Imports System.Reflection
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Data.Sql
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core.Serialization
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.Debtors.Transaction.Credit
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.General
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.RulesExtension
Namespace Debtors.Transaction

    Partial Public MustInherit Class SalesLine(Of T As SalesLine(Of T))
        Inherits CalvefenGeneralBusinessBase(Of T)

        ''' <summary>
        ''' Serializable so the data portal can carry it to the server and back; Exists and Message
        ''' are filled only on the instance returned by execution.
        ''' </summary>
        <Serializable()>
        Private Class GetOutstandingSalesOrderLinesCommand
            Inherits CommandBase

            Private ReadOnly _customerId As Integer
            Private ReadOnly _accountId As Integer
            Private ReadOnly _accountType As SalesLineType
            ''' <summary>
            ''' Order ids whose lines the procedure is asked to leave out, sent as a table
            ''' parameter.
            ''' </summary>
            Private ReadOnly _ExcludedSalesOrderIds As List(Of Integer)
            ''' <summary>
            ''' Stays False unless the procedure returns at least one row; written through its
            ''' backing field _Exists during execution.
            ''' </summary>
            Public ReadOnly Property Exists As Boolean = False
            ''' <summary>
            ''' Stays empty when nothing is outstanding; otherwise holds one sentence per row, each
            ''' ending in a line break.
            ''' </summary>
            Public ReadOnly Property Message As String = ""
            Public Sub New(CustomerId As Integer, AccountId As Integer, AccountType As SalesLineType, ExcludedSalesOrderIds As List(Of Integer))
                Me._customerId = CustomerId
                Me._accountId = AccountId
                Me._accountType = AccountType
                Me._ExcludedSalesOrderIds = ExcludedSalesOrderIds
            End Sub
            Protected Overrides Sub DataPortal_Execute()
                Dim sAccountName As String = ""
                Using connection = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                    Using command As SqlClient.SqlCommand = connection.Connection.CreateCommand
                        With command
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "[dr].[getOutstandingSalesOrderLines]"
                            ' The type decides both which id parameter receives _accountId and the
                            ' label used in the message. IC and IR both send @ProductId with the
                            ' label Product; SV and SB both send @ServiceRequestId but get
                            ' different labels.
                            Select Case Me._accountType
                                Case SalesLineType.GL
                                    .Parameters.AddWithValue("@AccountId", Me._accountId)
                                    sAccountName = "Account"
                                Case SalesLineType.IC
                                    .Parameters.AddWithValue("@ProductId", Me._accountId)
                                    sAccountName = "Product"
                                Case SalesLineType.JC
                                    .Parameters.AddWithValue("@JobId", Me._accountId)
                                    sAccountName = "Job"
                                Case SalesLineType.SV
                                    .Parameters.AddWithValue("@ServiceRequestId", Me._accountId)
                                    sAccountName = "Service Request"
                                Case SalesLineType.SP
                                    .Parameters.AddWithValue("@StructuredProductId", Me._accountId)
                                    sAccountName = "Structured Product"
                                Case SalesLineType.IR
                                    .Parameters.AddWithValue("@ProductId", Me._accountId)
                                    sAccountName = "Product"
                                Case SalesLineType.SB
                                    .Parameters.AddWithValue("@ServiceRequestId", Me._accountId)
                                    sAccountName = "Service Billing"
                                ' Any other line type throws before the command runs, leaving
                                ' Exists False and Message empty.
                                Case Else
                                    Throw New NotImplementedException("Account type does not exist")
                            End Select
                            .Parameters.AddWithValue("@CustomerId", Me._customerId)
                            .Parameters.AddTableParameter("@ExcludedSalesOrderIds", Me._ExcludedSalesOrderIds)
                            ' Sent in addition to the id parameter, so types that share a
                            ' parameter name (IC and IR, SV and SB) still reach the procedure as
                            ' distinct values.
                            .Parameters.AddWithValue("@SalesLineTypeId", Me._accountType)

                            Using reader = New ExtendedSafeDataReader(.ExecuteReader)
                                With reader
                                    Dim sb As New System.Text.StringBuilder
                                    Do While .Read()
                                        _Exists = True
                                        ' For a posted row with QuantityOutstanding 12.5 on order
                                        ' SO-1 and an IC line, the text reads "...this Product
                                        ' With a quantity Of 12.50 outstanding on a PROCESSED
                                        ' order 'SO-1' dated ..."; unposted rows show SAVED
                                        ' instead.
                                        sb.AppendLine(String.Format("This customer has this {0} With a quantity Of {1:n2} outstanding on a {2} order '{3}' dated {4:MMM dd, yyyy}",
                                                                    sAccountName,
                                                                    .GetDecimal("QuantityOutstanding"),
                                                                    If(.GetBoolean("IsPosted"), "PROCESSED", "SAVED         "),
                                                                    .GetString("SalesOrderNumber"),
                                                                    .GetDateTime("TransactionDate")))
                                    Loop

                                    ' Assigned after the loop, so when there are no rows Message
                                    ' becomes the empty text of the StringBuilder.
                                    Me._Message = sb.ToString()
                                End With
                            End Using
                        End With
                    End Using
                End Using
            End Sub
        End Class
    End Class

End Namespace

Namespace Debtors.Enquiry

    ''' <summary>
    ''' Enquiry object keyed only by Id; each list is fetched by its own GetList call on first
    ''' access rather than in DataPortal_Fetch.
    ''' </summary>
    <Serializable()>
    Public Class SaleHistory
        Inherits CalvefenBusinessBase(Of SaleHistory)
        Implements Platform.Enquiry.IInvalidateViewData

        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of LeadInfoList) = RegisterProperty(Of LeadInfoList)(Function(c) c.HeaderList)
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of OpportunityInfoList) = RegisterProperty(Of OpportunityInfoList)(Function(c) c.LineList)

        Public ReadOnly Property HeaderList As LeadInfoList
            Get
                ' Reloads when the field was never set or was cleared to Nothing by
                ' InvalidateData, so the first read after either case queries by the current Id
                ' and later reads reuse the cached list.
                If Not FieldManager.FieldExists(_HeaderListProperty) OrElse ReadProperty(_HeaderListProperty) Is Nothing Then
                    LoadProperty(_HeaderListProperty, LeadInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_HeaderListProperty)
            End Get
        End Property
        Public ReadOnly Property LineList As OpportunityInfoList
            Get
                ' Same lazy rule as HeaderList, applied independently, so reading one list never
                ' loads the other.
                If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, OpportunityInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        ''' <summary>
        ''' Shadows the base registration so Id is backed by a field that this class loads itself in
        ''' DataPortal_Fetch.
        ''' </summary>
        Protected Shared Shadows ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stores the criteria id and clears both lists; no list data is loaded here.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SaleHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            Me.InvalidateData()
        End Sub
        ''' <summary>
        ''' Sets both lists to Nothing through LoadProperty, which the getters treat as not loaded,
        ''' so the next access to HeaderList or LineList queries again.
        ''' </summary>
        Public Sub InvalidateData() Implements Platform.Enquiry.IInvalidateViewData.InvalidateData
            LoadProperty(_HeaderListProperty, Nothing)
            LoadProperty(_LineListProperty, Nothing)
        End Sub
    End Class

End Namespace
