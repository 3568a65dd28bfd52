' Transaction with a customer, reference, date and manufacture material lines, plus a call to
' check its line rules.
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Common.Transaction
  Public Interface IMaterials
    Inherits ITransaction

    ReadOnly Property Id As Integer
    ReadOnly Property Customer As Integer
    ReadOnly Property Reference As String
    ReadOnly Property TransactionDate As DateTime
    ReadOnly Property Materials As ManufactureMaterialLineList

    Sub CheckLineRules()


  End Interface
End Namespace
