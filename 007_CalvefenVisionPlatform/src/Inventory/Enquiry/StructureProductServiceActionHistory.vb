' Specialises the generic ServiceActionHistory base for structured products. The overridden
' ObjectTypeId is backed by a private field that the constructor sets to StructuredProduct, and
' callers can still reassign it afterwards.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace Inventory.Enquiry

  Public Class StructureProductServiceActionHistory
    Inherits ServiceActionHistory(Of StructureProductServiceActionHistory)

#Region " Business Methods "

    Private _ObjectTypeId As Enumerations.ObjectType
    Public Overrides Property ObjectTypeId As Enumerations.ObjectType
      Get
        Return _ObjectTypeId
      End Get
      Set(value As Enumerations.ObjectType)
        _ObjectTypeId = value
      End Set
    End Property

#End Region

#Region " Framework "

    Public Sub New()
      ObjectTypeId = Enumerations.ObjectType.StructuredProduct

    End Sub

#End Region

  End Class

End Namespace
