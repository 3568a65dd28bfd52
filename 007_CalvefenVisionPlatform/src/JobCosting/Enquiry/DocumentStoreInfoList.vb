Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace JobCosting.Enquiry

    ''' <summary>
    ''' Job-costing version of the generic document store list; it passes itself as the generic
    ''' argument, so the base works with this concrete class.
    ''' </summary>
    <Serializable()>
    Public Class DocumentStoreInfoList
        Inherits Platform.Common.Enquiry.DocumentStoreInfoList(Of DocumentStoreInfoList)

#Region " Factory Methods "

        Public Sub New()
            'Required by CSLA
        End Sub

#End Region

    End Class
End Namespace
