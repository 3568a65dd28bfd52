' Part of the sales transaction class: it runs the validation rules of one manufacture material
' line against the transaction's current rule state.
Imports Csla
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Debtors.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.General.Transaction

Namespace Debtors.Transaction

  Partial Public MustInherit Class SalesTransaction(Of T As SalesTransaction(Of T, L, C), L As BusinessListBase(Of L, C), C As {ISalesTransactionLine, ICheckRules})
    Inherits CalvefenTransactionBase(Of T, L, C)
    Implements ISalesTransaction, IExtendedProperty, IForeignExchange, ITransactionDocument, ICloneAsNew, IMaterials

#Region " Business Methods "

    ''' <summary>
    ''' The material line does the rule checking itself; this method only hands it the transaction's
    ''' RuleState, so each material checked this way is judged under the same state as the
    ''' transaction.
    ''' </summary>
    Private Sub CheckMaterialRules(mat As Inventory.Transaction.ManufactureMaterialLine)
      mat.CheckRules(RuleState)
    End Sub

#End Region

  End Class

End Namespace
