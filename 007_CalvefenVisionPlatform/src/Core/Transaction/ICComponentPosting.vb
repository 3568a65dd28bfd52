' A stock posting line that also carries a component item type, so it can be used wherever
' IPostICComponentTransactionLine is expected. Instances are built only through NewObject, because
' the constructor is private.
Namespace Core.Transaction

   <Serializable>
   Friend Class ICComponentPosting
      Inherits ICPosting
      Implements IPostICComponentTransactionLine

      Public ReadOnly Property ItemType As Enumerations.ComponentItemType Implements IPostICComponentTransactionLine.ItemType

      Private Sub New()

      End Sub

      ''' <summary>
      ''' Copies product, location, debit/credit amounts, stock amounts, quantities, text fields,
      ''' date and transaction type from the given posting, then adds the item type.
      ''' </summary>
      Public Shared Function NewObject(base As ICPosting, ItemType As Platform.Core.Enumerations.ComponentItemType) As ICComponentPosting
         Return New ICComponentPosting With {
            ._ItemType = ItemType,
            ._product = base.Product,
            ._location = base.Location,
            ._debit = base.Debit,
            ._credit = base.Credit,
            ._debitStock = base.DebitStock,
            ._creditStock = base.CreditStock,
            ._quantityIn = base.QuantityIn,
            ._quantityOut = base.QuantityOut,
            ._description = base.Description,
            ._reference = base.Reference,
            ._externalReference = base.ExternalReference,
            ._transactionDate = base.TransactionDate,
            ._transactionType = base.TransactionType
            }
      End Function

   End Class

End Namespace
