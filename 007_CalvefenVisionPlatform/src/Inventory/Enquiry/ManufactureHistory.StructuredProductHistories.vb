' Defines two history enquiries for structured products on top of the generic ManufactureHistory
' base: one for manufacture issues and one for manufacture orders. Each overrides the base's
' ObjectTypeId and TransactionTypeId with properties backed by private fields. Each constructor
' sets both values, so a new instance is already tied to StructuredProduct and its transaction
' type before a caller uses it. The two classes differ only in the transaction type they set, and
' callers can still reassign both properties after construction.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace Inventory.Enquiry

  Public Class StructuredProductManufactureIssueHistory
    Inherits ManufactureHistory(Of StructuredProductManufactureIssueHistory)

#Region " Business Methods "

    Private _ObjectTypeId As Enumerations.ObjectType
    Private _TransactionTypeId As Enumerations.TransactionType
    Public Overrides Property ObjectTypeId As Enumerations.ObjectType
      Get
        Return _ObjectTypeId
      End Get
      Set(value As Enumerations.ObjectType)
        _ObjectTypeId = value
      End Set
    End Property

    Public Overrides Property TransactionTypeId As Enumerations.TransactionType
      Get
        Return _TransactionTypeId
      End Get
      Set(value As Enumerations.TransactionType)
        _TransactionTypeId = value
      End Set
    End Property
#End Region

#Region " Framework "

    Public Sub New()
      ' Assigned through the overriding properties, so the values are stored in this class's own
      ' fields.
      ObjectTypeId = Enumerations.ObjectType.StructuredProduct
      TransactionTypeId = Enumerations.TransactionType.ManufactureIssue

    End Sub

#End Region

  End Class

  Public Class StructuredProductManufactureOrderHistory
    Inherits ManufactureHistory(Of StructuredProductManufactureOrderHistory)

#Region " Business Methods "

    Private _ObjectTypeId As Enumerations.ObjectType
    Private _TransactionTypeId As Enumerations.TransactionType
    Public Overrides Property ObjectTypeId As Enumerations.ObjectType
      Get
        Return _ObjectTypeId
      End Get
      Set(value As Enumerations.ObjectType)
        _ObjectTypeId = value
      End Set
    End Property

    Public Overrides Property TransactionTypeId As Enumerations.TransactionType
      Get
        Return _TransactionTypeId
      End Get
      Set(value As Enumerations.TransactionType)
        _TransactionTypeId = value
      End Set
    End Property
#End Region

#Region " Framework "

    Public Sub New()
      ' Same as the issue history except that the transaction type is ManufactureOrder.
      ObjectTypeId = Enumerations.ObjectType.StructuredProduct
      TransactionTypeId = Enumerations.TransactionType.ManufactureOrder

    End Sub

#End Region

  End Class

End Namespace
