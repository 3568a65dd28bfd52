Imports System.Linq.Expressions
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Finance
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction

    ''' <summary>
    ''' Represents a Sales Quote which is a type of Sales Transaction.
    ''' <para>Inherits from SalesTransaction(Of SalesQuote, SalesQuoteLineList, SalesQuoteLine)</para>
    ''' </summary>
    <Serializable()>
    Public Class SalesQuote
        Inherits SalesTransaction(Of SalesQuote, SalesQuoteLineList, SalesQuoteLine)

#Region " Base Overrides "

#Region " Methods "

        Public Overrides Function CanCreateTransactionFrom(transactionType As TransactionType) As Boolean
            'Check for all related sales transactions to determine if we can create the transaction
            If transactionType = TransactionType.SalesOrder OrElse _
               transactionType = TransactionType.SalesDelivery OrElse _
               transactionType = TransactionType.SalesInvoice Then

                ' Orders, deliveries and invoices may be created only from a processed, accepted
                ' quote that still has at least one unused line.
                Return (Me.IsProcessed AndAlso _
                        Me.SalesQuoteStatus = SalesQuoteStatus.Accepted AndAlso _
                        Me.AllowWriteAfterProcess)
            End If

            Return MyBase.CanCreateTransactionFrom(transactionType)
        End Function

        Public Overrides ReadOnly Property IsSavable As Boolean
            Get
                ' A processed quote can never be saved, whatever its dirty or valid state.
                Return (MyBase.IsSavable AndAlso Not Me.IsProcessed)
            End Get
        End Property

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            'Override to handle stopping editing of customer data for sales orders
            If propertyName.Equals("Customer") OrElse _
               propertyName.Equals("DeliveryCustomer") OrElse _
               propertyName.Equals("InvoiceCustomer") Then

                ' The three customer properties share the write access of the order customer, so
                ' they cannot be locked or unlocked separately. The order customer's property name
                ' must not be one of these three, or this call would recurse without end.
                Return CanWriteProperty(_OrderCustomerProperty.Name)
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            'Prevent duplicates for automatic transaction numbers
            ValidationRules.AddRule(AddressOf CommonRules.NoDuplicateAutoTransactionNumberAllowed, _
                                    New CommonRules.NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _
                                                                                      _IdProperty.Name, _
                                                                                      _IsAutomaticProperty.Name, "[dr].[SalesQuote]", _
                                                                                      "SalesQuoteNumber", "SalesQuoteId"))

            'Prevent deleted lines from processed quotes if they have been 
            'used to create transactions
            ValidationRules.AddRule(AddressOf PreventDeleteOfProcessedLines, _LinesProperty)

            ' Runs for the order customer; CustomerValueUpdated decides in which rule states it
            ' acts.
            ValidationRules.AddRule(AddressOf CustomerValueUpdated, _OrderCustomerProperty)
        End Sub

        ''' <summary>
        ''' Fails only for a processed quote whose removed lines are referenced by another
        ''' transaction; unprocessed quotes may drop lines freely.
        ''' </summary>
        Private Shared Function PreventDeleteOfProcessedLines(ByVal target As SalesQuote, ByVal e As Csla.Validation.RuleArgs) As Boolean

            'We can remove lines freely if they are not processed, so return true
            'If the order has been processed then we need to make sure that the
            'DELETED lines have not been imported on other orders
            If target.IsProcessed AndAlso _
               target.Lines.IsADeletedLineUsed() Then

                e.Description = "Cannot delete lines after quote has been processed and the line is reference in another transaction"
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Copies the order customer into the delivery and invoice customers, but only when rules
        ''' run on initialise or fetch; in other states those values are left alone. The rule always
        ''' passes.
        ''' </summary>
        Private Shared Function CustomerValueUpdated(ByVal target As SalesQuote, ByVal e As Csla.Validation.RuleArgs) As Boolean

            'Set invoice and delivery customer from the order customer on initialise and fetch
            If target.RuleState = ValidationRuleState.Initialise OrElse _
               target.RuleState = ValidationRuleState.OnFetch Then

                ' LoadProperty bypasses authorization, so the copy works even when the customer
                ' fields are not writable.
                target.LoadProperty(Of Integer)(_DeliveryCustomerProperty,
                                                target.OrderCustomer)

                target.LoadProperty(Of Integer)(_InvoiceCustomerProperty,
                                                target.OrderCustomer)

                ' LoadProperty does not run rules, so the two copied values are validated
                ' explicitly here.
                target.ValidationRules.CheckRules(_DeliveryCustomerProperty)
                target.ValidationRules.CheckRules(_InvoiceCustomerProperty)

            End If

            Return True

        End Function

        Public Overrides ReadOnly Property AllowedSourceTransactionTypes As List(Of TransactionType)
            Get
                ' An empty list means a quote cannot be created from any other transaction. A new
                ' list is returned on each call.
                Return New List(Of TransactionType)
            End Get
        End Property

        Public Overrides ReadOnly Property TransactionType As TransactionType
            Get
                Return TransactionType.SalesQuote
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowWriteAfterProcess As Boolean
            Get
                ' True while any line is unused; with no lines this is False.
                Return Me.Lines.Any(Function(ln) Not ln.LineUsed)
            End Get
        End Property

#End Region

#End Region

#Region " Properties "

        ''' <summary>
        ''' Gets or Sets the SalesQuoteStatus property value.
        ''' <para>The SalesQuoteStatus specifies the current status of the Sales Quote</para>
        ''' </summary>
        Public Property SalesQuoteStatus As SalesQuoteStatus
            Get
                Return GetProperty(_SalesQuoteStatusProperty)
            End Get
            Set(ByVal value As SalesQuoteStatus)
                SetProperty(_SalesQuoteStatusProperty, value)
            End Set
        End Property
        Private Shared _SalesQuoteStatusProperty As PropertyInfo(Of SalesQuoteStatus) = RegisterProperty(Of SalesQuoteStatus)(Function(c) c.SalesQuoteStatus)

#End Region

#Region " Set Access Rights "

        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            ' The lines rule is rechecked only while the line list raises change events, so a bulk
            ' load does not trigger it once per change.
            If Me.Lines.RaiseListChangedEvents AndAlso _
               TypeOf e.ChildObject Is SalesQuoteLineList Then
                Me.CheckRules(_LinesProperty)
            End If
        End Sub

        Protected Overrides Function GetShortTransactionName() As String
            Return "Quote"
        End Function

        Protected Overrides Function GetBatchNo() As Integer
            Return 0
        End Function


#End Region

#Region " Factory Methods "

        Private Sub New()
            'Require use of factory method to maintain control over the object's life.
        End Sub

        ''' <summary>
        ''' Gets an instance of the object for the specified transaction number
        ''' </summary>
        Public Shared Overloads Function GetObject(ByVal sourceObject As ITransaction, ByVal transactionNumber As String) As SalesQuote

            ' Only the transaction number is passed as a parameter; the table and column names are
            ' fixed text.
            Dim currentId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber", _
                                                                                            "SalesQuoteId", _
                                                                                            "[dr].[SalesQuote]", _
                                                                                            "SalesQuoteNumber"),
                                                                           "@TransactionNumber", transactionNumber)

            If currentId.HasValue Then

                Return GetObject(sourceObject, currentId.Value)

            Else
                ' An unknown number throws rather than returning Nothing.
                Throw New Core.Exception.DoesNotExistException(GetType(SalesQuote))
            End If

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Creates a new instance of the object from the underlying database source.
        ''' </summary>
        ''' <remarks>
        ''' This process is used as part of the data portal process for the creation of a new object instance.  The object
        ''' is *NOT* inserted into the database as part of this process, that occurs when the Insert() method is called
        ''' as part of the data portal "Update" call that is instigated via a call to Save
        ''' </remarks>
        Protected Overrides Sub OnCreate()
            ' New quotes start Pending with an empty line list.
            LoadProperty(Of SalesQuoteStatus)(_SalesQuoteStatusProperty, SalesQuoteStatus.Pending)
            LoadProperty(Of SalesQuoteLineList)(_LinesProperty, SalesQuoteLineList.NewList())
        End Sub

        Protected Overrides Sub AddMergeParameters(parameters As SqlClient.SqlParameterCollection)
            parameters.AddWithValue("@SalesQuoteStatusId", SalesQuoteStatus)
        End Sub

        ''' <summary>
        ''' Retrieves the current object instance from the underlying database source.
        ''' </summary>
        Protected Overrides Sub OnFetch(ByVal Id As Integer)
            Using mgr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getSalesQuote]"

                    cmd.Parameters.AddWithValue("@SalesQuoteId", Id)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        If dr.Read Then
                            Dim quoteReader As ExtendedSafeDataReader = dr

                            'Map base Transaction Properties
                            LoadProperty(Of Integer)(_IdProperty, quoteReader.GetInteger("SalesQuoteId"))
                            LoadProperty(Of String)(_TransactionNumberProperty, quoteReader.GetString("SalesQuoteNumber"))
                            ' IsAutomatic is only ever set True here; otherwise it keeps its
                            ' initial value.
                            If UseAutomaticNumbering Then LoadProperty(Of Boolean)(_IsAutomaticProperty, True)
                            LoadProperty(Of Integer)(_OrderCustomerProperty, quoteReader.GetInteger("CustomerId"))

                            'Map sales quote properties
                            LoadProperty(Of SalesQuoteStatus)(_SalesQuoteStatusProperty, quoteReader.GetEnum(Of SalesQuoteStatus)("SalesQuoteStatusId"))
                            LoadProperty(Of String)(_ReferenceProperty, quoteReader.GetString("Reference"))
                            LoadProperty(Of Date)(_TransactionDateProperty, quoteReader.GetDateTime("TransactionDate"))
                            LoadProperty(Of Decimal)(_DiscountPercentageProperty, quoteReader.GetDecimal("DiscountPercentage"))
                            LoadProperty(Of Integer)(_AnalysisCodeProperty, quoteReader.GetInteger("AnalysisCodeId"))
                            LoadProperty(Of Integer)(_SalesRepresentativeProperty, quoteReader.GetInteger("SalesRepresentativeId"))
                            LoadProperty(Of Integer)(_ProjectProperty, quoteReader.GetInteger("ProjectId"))
                            LoadProperty(Of Integer)(_LocationProperty, quoteReader.GetInteger("LocationId"))
                            LoadProperty(Of String)(_NotesProperty, quoteReader.GetString("Notes"))
                            LoadProperty(Of Decimal)(_ExchangeRateProperty, quoteReader.GetDecimal("ExchangeRate"))
                            LoadProperty(Of Boolean)(_ExchangeRateIsFixedProperty, quoteReader.GetBoolean("ExchangeRateIsFixed"))
                            LoadProperty(Of Integer)(_DeliveryAddressIdProperty, quoteReader.GetInteger("DeliveryAddressId"))
                            LoadProperty(Of String)(_InstructionsProperty, quoteReader.GetString("DeliveryInstructions"))
                            LoadProperty(Of Date)(_DeliveryDateProperty, quoteReader.GetDateTime("DeliveryDate"))

                            'If we didn't close the order set processed to true because nothing
                            'much will change on quote once its processed
                            If quoteReader.GetBoolean("IsPosted") Then MarkProcessed()

                            If quoteReader.GetBoolean("TaxInclusive") Then
                                LoadProperty(Of TransactionPriceMode)(_PriceEntryModeProperty, TransactionPriceMode.Inclusive)
                            Else
                                LoadProperty(Of TransactionPriceMode)(_PriceEntryModeProperty, TransactionPriceMode.Exclusive)
                            End If

                            ' The address text is resolved by id from DeliveryAddressList; with no
                            ' match it is left unset, and if several match the last one wins.
                            For Each deliveryAddress As DeliveryAddressDetailInfo In Me.DeliveryAddressList
                                If deliveryAddress.Id = Me.DeliveryAddressId Then
                                    LoadProperty(Of String)(_DeliveryAddressProperty, deliveryAddress.ToString())
                                End If
                            Next

                            'Read security properites
                            _CreatedBy = quoteReader.GetString("CreatedBy")
                            _CreationDateTime = quoteReader.GetDateTime("CreatedOn")
                            _LastModifiedBy = quoteReader.GetString("LastModifiedBy")
                            _LastModifiedDateTime = quoteReader.GetDateTime("LastModifiedOn")

                            ' The procedure returns the header first and the lines in the next
                            ' result set; this is reached only when a header row exists.
                            dr.NextResult()

                            'Obtain the lines subordinate objects as part of the same data access
                            'operation
                            LoadProperty(Of SalesQuoteLineList)(_LinesProperty, SalesQuoteLineList.GetList(dr, Me.CurrencyDetails))
                            ' This stored flag is a snapshot taken at load; the
                            ' AllowWriteAfterProcess override recomputes it from the current
                            ' lines.
                            LoadProperty(Of Boolean)(_AllowWriteAfterProcessProperty, _
                                                     Me.Lines.Any(Function(ln) Not ln.LineUsed))
                        Else
                            Throw New Core.Exception.DoesNotExistException(GetType(SalesQuote))
                        End If
                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Deletes the current instance from the underlying database.
        ''' </summary>
        Protected Overrides Sub OnDelete(ByVal Id As Integer)
            Using mgr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                'Log object 
                ApplicationLog.WriteEntry(Id, Me.GetType(), ApplicationLogAction.Delete)

                Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[deleteSalesQuote]"

                    With cmd.Parameters
                        .AddWithValue("@SalesQuoteId", Id)
                    End With

                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

#Region " Cloning "

        ''' <summary>
        ''' Set the default status of cloned quotes to pending
        ''' </summary>
        Protected Overrides Sub CloneAsNew()
            MyBase.CloneAsNew()
            ' Runs after the base clone so a copy of an accepted quote starts again as Pending.
            LoadProperty(Of SalesQuoteStatus)(_SalesQuoteStatusProperty, SalesQuoteStatus.Pending)

        End Sub

#End Region

    End Class

End Namespace
