Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Import

Namespace Export

Public Class CustomerDeliveryMethodExport
  Inherits CalvefenExportBase(Of CustomerDeliveryMethodExportInfoList, CustomerDeliveryMethodExportInfo)

#Region " Constructors "

  Public Sub New()
    MyBase.new()
  End Sub

#End Region

#Region " Properties "

  ''' <summary>
  ''' Builds a new import object on every read of this property.
  ''' </summary>
  Public Overrides ReadOnly Property ImportClass As ImportBase
    Get
      'NOTE: At this stage, generic import is only for platform objects. It is up to the 
      ' application to manage an import for actual application objects
      Return New CustomerDeliveryMethodImportBase()
    End Get
  End Property

  Public Overrides ReadOnly Property CanAccessView As Boolean
    Get
      ' Access follows the permission on CustomerExport, not on this class. Granting or revoking
      ' customer export access also governs this view.
      Return Principal.CurrentPrincipal.CanAccessObject(GetType(CustomerExport).FullName)
    End Get
  End Property

#End Region

End Class
End Namespace
