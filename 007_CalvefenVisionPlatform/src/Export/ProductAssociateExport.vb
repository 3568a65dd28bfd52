Imports Csla.Data
Imports Calvefen.Vision.Platform.Core

Namespace Export

    ''' <summary>
    ''' The export maintains a list of export infos which hold
    ''' all the exportable fields. All which will be exported
    ''' by the genaric export 
    ''' </summary>
    <Serializable()> _
    Public Class ProductAssociateExport : Inherits CalvefenExportBase(Of ProductAssociateExportInfoList, ProductAssociateExportInfo)

        Public Overloads Overrides ReadOnly Property ImportClass() As Import.ImportBase
            Get
                ' Each read returns a new import instance, which is the matching import for this
                ' export.
                Return New Import.ProductAssociateImportBase
            End Get
        End Property

        Public Overloads Overrides ReadOnly Property CanAccessView() As Boolean
            Get
                ' Access is checked against the full type name of ProductExport, so viewing
                ' associates needs the same right as the product export.
                Return Security.Principal.CurrentPrincipal().CanAccessObject(GetType(ProductExport).FullName())
            End Get
        End Property


    End Class

End Namespace
