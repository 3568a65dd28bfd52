Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security

Namespace Creditors.Transaction

    ''' <summary>
    ''' One processed purchase invoice whose Block Invoice Payment flag can be switched in a
    ''' <see cref="BlockInvoice"/> batch.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class BlockInvoiceLine
        Inherits CalvefenGeneralBusinessBase(Of BlockInvoiceLine)

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Supplier)
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        Private Shared ReadOnly _BlockInvoicePaymentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BlockInvoicePayment)
        Private Shared ReadOnly _OriginalBlockInvoicePaymentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.OriginalBlockInvoicePayment)

        ''' <summary>
        ''' The purchase invoice id.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Public ReadOnly Property Supplier As Integer
            Get
                Return GetProperty(_SupplierProperty)
            End Get
        End Property

        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Public ReadOnly Property Total As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        Public Property BlockInvoicePayment As Boolean
            Get
                Return GetProperty(_BlockInvoicePaymentProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_BlockInvoicePaymentProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The flag as it was read, so only lines that were switched are saved.
        ''' </summary>
        Public ReadOnly Property OriginalBlockInvoicePayment As Boolean
            Get
                Return GetProperty(_OriginalBlockInvoicePaymentProperty)
            End Get
        End Property

        Public ReadOnly Property IsChanged As Boolean
            Get
                Return BlockInvoicePayment <> OriginalBlockInvoicePayment
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            DisableIEditableObject = True
        End Sub

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As BlockInvoiceLine
            Return DataPortal.FetchChild(Of BlockInvoiceLine)(edr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("PurchaseInvoiceId"))
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseInvoiceNumber"))
                LoadProperty(_SupplierProperty, .GetInteger("InvoiceSupplierId"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_TotalProperty, .GetDecimal("ForeignTotal"))
                LoadProperty(_BlockInvoicePaymentProperty, .GetBoolean("BlockInvoicePayment"))
                LoadProperty(_OriginalBlockInvoicePaymentProperty, .GetBoolean("BlockInvoicePayment"))
            End With
        End Sub

        Private Sub Child_Update()
            If Not IsChanged Then Exit Sub
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[updatePurchaseInvoiceBlockedStatus]"
                    cmd.Parameters.AddWithValue("@PurchaseInvoiceId", Id)
                    cmd.Parameters.AddWithValue("@BlockInvoicePayment", BlockInvoicePayment)
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                    cmd.Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            LoadProperty(_OriginalBlockInvoicePaymentProperty, BlockInvoicePayment)
        End Sub

#End Region

    End Class

End Namespace
