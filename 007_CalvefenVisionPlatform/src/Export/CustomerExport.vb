' Binds the generic export base to customer export lists and items, and pairs it with a customer
' import class.
Imports Csla

Namespace Export

    Public Class CustomerExport
        Inherits CalvefenExportBase(Of CustomerExportInfoList, CustomerExportInfo)

#Region " Methods "
        Public Overrides ReadOnly Property ImportClass() As Import.ImportBase
            Get
                ' Each read of this property builds a new import object rather than returning a
                ' cached one.
                Return New Import.CustomerImportBase
            End Get
        End Property
#End Region

    End Class

End Namespace
