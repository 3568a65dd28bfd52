' Gives a fixed asset's saved-transaction history. An enquiry object fetches its line list on
' first read for the inherited date window and asset Id, and a line type copies one data-reader
' row into the inherited line fields. The shared base sets the date window when it is fetched and
' then calls InvalidateData. InvalidateData empties the cached list, so the next LineList read
' queries again with whatever StartDate and EndDate hold at that moment.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets.Enquiry

<Serializable()> _
Public Class FixedAssetSavedTransactionHistory
    Inherits FixedAssetTransactionHistory(Of FixedAssetSavedTransactionHistory)

#Region " Properties "

    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of FixedAssetSavedTransactionLineInfoList) = RegisterProperty(Of FixedAssetSavedTransactionLineInfoList)(Function(c) c.LineList)
    Public ReadOnly Property LineList() As FixedAssetSavedTransactionLineInfoList
        Get
            ' Nothing means the list is not loaded yet or was invalidated. A loaded list is kept
            ' even if StartDate or EndDate change later, until InvalidateData runs.
            If ReadProperty(_LineListProperty) Is Nothing Then
                LoadProperty(_LineListProperty, FixedAssetSavedTransactionLineInfoList.GetList(StartDate, EndDate, Id))
            End If
            Return GetProperty(_LineListProperty)
        End Get
    End Property


#End Region

#Region " Methods "

    Public Overrides Sub InvalidateData()
        ' Storing Nothing, rather than an empty list, is what the LineList getter tests for, so
        ' the next read fetches again.
        LoadProperty(_LineListProperty, DirectCast(Nothing, FixedAssetSavedTransactionLineInfoList))
    End Sub

#End Region

End Class

''' <summary>
''' Line of the saved-transaction history. It adds no fields to the inherited line type, only the
''' row mapping below.
''' </summary>
<Serializable()> _
Public Class FixedAssetSavedTransactionLineInfo
    Inherits FixedAssetTransactionLineInfo(Of FixedAssetSavedTransactionLineInfo)

#Region " Data Access "

    ''' <summary>
    ''' Copies one row into the line. The transaction type is read from the row's TransactionType
    ''' column, so rows of different types can sit in one list, and the supplier columns fill the
    ''' generic Party fields.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of Enumerations.TransactionType)("TransactionType"))

        LoadProperty(_TransactionIdProperty, edr.GetInteger("TransactionId"))
        LoadProperty(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
        LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
        LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
        LoadProperty(_PartyProperty, edr.GetInteger("SupplierId"))
        LoadProperty(_PartyCodeProperty, edr.GetString("SupplierCode"))
        LoadProperty(_PartyDescriptionProperty, edr.GetString("SupplierName"))
        LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
        LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
        LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
        LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
        LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

        LoadProperty(_IdProperty, edr.GetInteger("LineId"))
        LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
        LoadProperty(_NotesProperty, edr.GetString("Notes"))
        LoadProperty(_DescriptionProperty, edr.GetString("Description"))
        ' DeliveryDate may be null in the row, so it is read as a nullable date.
        LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
        ' Completed is true only when IsLineOutstanding is 0. For example, 1 gives Completed =
        ' False.
        LoadProperty(_CompletedProperty, edr.GetInteger("IsLineOutstanding") = 0)

        LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
        LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCost"))
        LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitCostIncl"))
        LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Cost"))
        LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
        LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount"))

        LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
        LoadProperty(_TotalProperty, edr.GetDecimal("Total"))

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

End Class
End Namespace
