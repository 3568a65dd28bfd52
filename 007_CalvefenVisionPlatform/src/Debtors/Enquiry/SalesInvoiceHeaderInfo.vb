' Loads a customer's invoice-style transaction headers for a date range into a read-only list.
' GetList packs the customer id and dates into criteria and calls the CSLA data portal, which runs
' DataPortal_Fetch against a stored procedure. Each returned row becomes a header object whose
' Child_Fetch first checks the transaction type and then copies the columns into properties. A row
' with any other transaction type raises an exception, which ends the whole list fetch.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Services

Namespace Debtors.Enquiry
    ''' <summary>
    ''' One invoice, credit, job-costed invoice, job credit or job pre-invoice header. The class
    ''' cannot be subclassed and is populated only from a data reader row.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SalesInvoiceHeaderInfo
        Inherits SalesTransactionHeaderInfo(Of SalesInvoiceHeaderInfo)


#Region " Business Methods "


#End Region



#Region " Data Access - Fetch "

        Private Sub New()
            ' Require use of factory methods.
        End Sub

        ''' <summary>
        ''' Reads the current reader row without advancing it, and accepts only five transaction
        ''' types.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                ' The type is read from the column named TransactionType, not TransactionTypeId as
                ' the line query names it. It is re-read for each comparison, and the first match
                ' short-circuits the rest.
                If .GetEnum(Of TransactionType)("TransactionType") = TransactionType.SalesInvoice OrElse _
                   .GetEnum(Of TransactionType)("TransactionType") = TransactionType.SalesCredit OrElse _
                   .GetEnum(Of TransactionType)("TransactionType") = TransactionType.JobCostedInvoice OrElse _
                   .GetEnum(Of TransactionType)("TransactionType") = TransactionType.JobCredit OrElse _
                   .GetEnum(Of TransactionType)("TransactionType") = TransactionType.JobPreInvoice Then


                    LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionType"))
                    ' The header's Id comes from the TransactionId column.
                    LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                    LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                    LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                    LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                    LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                    LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                    LoadProperty(_ReferenceProperty, .GetString("Reference"))
                    LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                    LoadProperty(_TotalProperty, .GetNullableDecimal("Total"))
                    ' The header's Discount property is loaded from the DiscountPercentage column,
                    ' so it holds a percentage rather than an amount.
                    LoadProperty(_DiscountProperty, .GetNullableDecimal("DiscountPercentage"))
                    ' Instructions are loaded from the DeliveryInstructions column.
                    LoadProperty(_InstructionsProperty, .GetString("DeliveryInstructions"))
                    LoadProperty(_NoteProperty, .GetString("Notes"))
                    LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                    LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                    LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
                    LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                    LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                    LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))
                    LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                    LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                    LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                    LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                    LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                    LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                    LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))
                    ' HasDocument is read as a non-nullable boolean straight from the row.
                    LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
                    LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                Else
                    ' Thrown for any other type. Because nothing in the list fetch catches it, one
                    ' unexpected row stops the whole list from loading.
                    Throw New InvalidOperationException("Transaction Type must be a sales invoice, sales credit, costed invoice or preinvoice.")
                End If
            End With

        End Sub


#End Region



    End Class

    ''' <summary>
    ''' A read-only list of invoice-type headers for one customer and date range.
    ''' </summary>
    <Serializable()> _
    Public Class SalesInvoiceHeaderInfoList
        Inherits CalvefenReadOnlyListBase(Of SalesInvoiceHeaderInfoList, SalesInvoiceHeaderInfo)

#Region "Business Methods"

#End Region

#Region "Data Access - Fetch"

        Private Sub New()
            ' require use of factory method
        End Sub

        ''' <summary>
        ''' The criteria constructor receives the start date, end date and customer id in that
        ''' order, unlike this method's parameters.
        ''' </summary>
        Friend Shared Function GetList(ByVal CustomerId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As SalesInvoiceHeaderInfoList
            Dim criteria As New CustomerTransactionViewCriteria(StartDate, EndDate, CustomerId)
            Return DataPortal.Fetch(Of SalesInvoiceHeaderInfoList)(criteria)
        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As CustomerTransactionViewCriteria)

            ' Opens the list for adding and mutes change notifications for the duration of the
            ' bulk load.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using mngr As ConnectionManager(Of SqlConnection) = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = mngr.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        ' The stored procedure in the dr schema returns one row per header. Each
                        ' row must carry every column that Child_Fetch reads.
                        .CommandText = "[dr].[getCustomerInvoiceHistoryHeader]"
                        .Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                        .Parameters.AddWithValue("@StartDate", criteria.StartDate)
                        .Parameters.AddWithValue("@EndDate", criteria.EndDate)
                        Using sdr As New ExtendedSafeDataReader(.ExecuteReader)
                            While sdr.Read
                                ' Each row goes through SalesInvoiceHeaderInfo's GetObject, which
                                ' leads into the type check in Child_Fetch.
                                Me.Add(SalesInvoiceHeaderInfo.GetObject(sdr))
                            End While
                        End Using
                    End With
                End Using
            End Using

            ' Relocks the list and restores notifications once all rows are in.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
