Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Import

Namespace Export

Public Class FixedAssetDepreciationBookExport
  Inherits CalvefenExportBase(Of FixedAssetDepreciationBookExportInfoList, FixedAssetDepreciationBookExportInfo)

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
      Return New FixedAssetDepreciationBookImportBase()
    End Get
  End Property

  Public Overrides ReadOnly Property CanAccessView As Boolean
    Get
      ' Access is checked against this export's own full type name.
      Return Principal.CurrentPrincipal.CanAccessObject(GetType(FixedAssetDepreciationBookExport).FullName)
    End Get
  End Property

#End Region

End Class

End Namespace
