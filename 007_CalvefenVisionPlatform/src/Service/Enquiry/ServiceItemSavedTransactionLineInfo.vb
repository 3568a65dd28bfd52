' Loads a read-only list of saved transaction lines for one service item within a date range.
' ServiceItemSavedTransactionLineInfoList.GetList wraps the service item id and dates in a
' ServiceItemTransactionViewCriteria and sends it through the CSLA data portal. The portal's
' DataPortal_Fetch runs the [sv].[getServiceItemSavedTransactionLines] stored procedure and turns
' each result row into a ServiceItemSavedTransactionLineInfo. Each line object copies header,
' party, audit, amount and analysis columns from the current reader row in Child_Fetch, and
' decides from the transaction type whether the party is a supplier or a customer.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Security.Helpers


Namespace Service.Enquiry

    <Serializable()>
    Public NotInheritable Class ServiceItemSavedTransactionLineInfo
        Inherits ServiceItemTransactionLineInfo(Of ServiceItemSavedTransactionLineInfo)

#Region "Core"

#Region "Constructors"

        Public Sub New()
            MyBase.New()

        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Called through the child data portal with the reader already on a row; it reads only
        ''' that row and never advances the reader, so the list's While loop owns iteration. Column
        ''' names here must match the stored procedure's result set, and the row's LineId becomes
        ''' the object's Id, not the TransactionId.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of TransactionType)("TransactionType"))
            LoadProperty(_TransactionIdProperty, edr.GetInteger("TransactionId"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetNullableDateTime("TransactionDate"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))

            LoadProperty(_PartyProperty, edr.GetInteger("PartyId"))
            LoadProperty(_PartyCodeProperty, edr.GetString("PartyCode"))
            LoadProperty(_PartyDescriptionProperty, edr.GetString("PartyName"))
            ' TransactionType is read back from the property loaded just above, so this Select
            ' must stay after that LoadProperty. The six purchase types set the party object type
            ' to Supplier; every other type, including any enum member added later, falls to
            ' Customer.
            Select Case TransactionType
                Case Enumerations.TransactionType.PurchaseInvoice, Enumerations.TransactionType.PurchaseOrder, Enumerations.TransactionType.PurchaseReturn,
                    Enumerations.TransactionType.PurchaseRequisition, Enumerations.TransactionType.PurchaseCredit, Enumerations.TransactionType.PurchaseDelivery

                    LoadProperty(_PartyObjectTypeProperty, ObjectType.Supplier)

                Case Else

                    LoadProperty(_PartyObjectTypeProperty, ObjectType.Customer)

            End Select

            ' From here on, document the correct order... will be easier to track future amendments
            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

            LoadProperty(_IdProperty, edr.GetInteger("LineId"))
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            LoadProperty(_QuantityProperty, edr.GetNullableDecimal("Quantity"))
            ' The reader's UnitPrice and UnitPriceIncl columns feed the exclusive and inclusive
            ' unit cost properties, so the column and property names differ here.
            LoadProperty(_UnitCostExclusiveProperty, edr.GetNullableDecimal("UnitPrice"))
            LoadProperty(_UnitCostInclusiveProperty, edr.GetNullableDecimal("UnitPriceIncl"))
            LoadProperty(_ExtendedPriceProperty, edr.GetNullableDecimal("Price"))
            LoadProperty(_DiscountPercentageProperty, edr.GetNullableDecimal("DiscountPercentage"))
            LoadProperty(_DiscountAmountProperty, edr.GetNullableDecimal("Discount"))
            LoadProperty(_TaxProperty, edr.GetNullableDecimal("Tax"))
            LoadProperty(_TotalProperty, edr.GetNullableDecimal("Total"))

            LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))

            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

        End Sub

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Read-only collection of saved transaction lines; the constructor is private, so it is
    ''' created only through GetList and the data portal.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceItemSavedTransactionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceItemSavedTransactionLineInfoList, ServiceItemSavedTransactionLineInfo)

#Region "Core"

#Region "Constructors"

        Private Sub New()

        End Sub

#End Region

        Friend Shared Function GetList(serviceItemId As Integer, startDate As Date, endDate As Date) As ServiceItemSavedTransactionLineInfoList

            Return DataPortal.Fetch(Of ServiceItemSavedTransactionLineInfoList)(New ServiceItemTransactionViewCriteria(serviceItemId, startDate, endDate))

        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Invoked by the data portal for GetList's criteria. The list is unlocked and change
        ''' notifications are muted so Add works on a read-only list without raising an event per
        ''' row; both are restored once the reader is exhausted and the command and connection are
        ''' disposed.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As ServiceItemTransactionViewCriteria)

            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cn As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cm As SqlCommand = cn.Connection.CreateCommand()

                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[sv].[getServiceItemSavedTransactionLines]"
                    ' The three criteria values are passed unchanged, and any filtering by date
                    ' range is left to the stored procedure.
                    cm.Parameters.AddWithValue("@ServiceItemId", criteria.ServiceItemId)
                    cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using edr As New ExtendedSafeDataReader(cm.ExecuteReader())
                        While edr.Read()
                            Add(ServiceItemSavedTransactionLineInfo.GetObject(edr))
                        End While
                    End Using

                End Using

            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
