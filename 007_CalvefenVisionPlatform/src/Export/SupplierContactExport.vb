Namespace Export
    ''' <summary>
    ''' Export view of supplier contacts that links to its import counterpart.
    ''' </summary>
    Public Class SupplierContactExport
        Inherits CalvefenExportBase(Of SupplierContactExportInfoList, SupplierContactExportInfo)

#Region " Construction "

        ''' <summary>
        ''' Initializes a new instance of the <see cref="SupplierContactExport" /> class.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Overrides "

        ''' <summary>
        ''' Gets the import class.
        ''' </summary>
        ''' <value>The class that will be used to import data from this/these objects to other Calvefen API data models.</value>
        Public Overrides ReadOnly Property ImportClass() As Import.ImportBase
            Get
                ' Each read returns a new import object rather than a shared one.
                Return New Import.SupplierContactImportBase()
            End Get
        End Property

        ''' <summary>
        ''' Gets whether the current user can access this view.
        ''' </summary>
        Public Overrides ReadOnly Property CanAccessView() As Boolean
            Get
                ' Access is checked against the SupplierExport type name, so rights to the
                ' supplier export also decide access to this contact view.
                Return Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal.CanAccessObject(GetType(SupplierExport).FullName)
            End Get
        End Property

#End Region

    End Class
End Namespace
