' Builds a manufacture history enquiry limited to products and manufacture-issue transactions by
' fixing both filters in its constructor; everything else comes from the ManufactureHistory base.
Namespace Inventory.Enquiry

    Public Class ProductManufactureIssueHistory

        Inherits ManufactureHistory(Of ProductManufactureIssueHistory)

        Public Sub New()
            Me.ObjectTypeId = Core.Enumerations.ObjectType.Product
            Me.TransactionTypeId = Core.Enumerations.TransactionType.ManufactureIssue
        End Sub

        Public Overrides Property ObjectTypeId As Core.Enumerations.ObjectType

        Public Overrides Property TransactionTypeId As Core.Enumerations.TransactionType

    End Class

End Namespace
