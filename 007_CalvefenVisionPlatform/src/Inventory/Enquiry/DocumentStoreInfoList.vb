' Binds the shared document store list to inventory enquiries through its own type parameter,
' adding only a public constructor.
Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class DocumentStoreInfoList
        Inherits Common.Enquiry.DocumentStoreInfoList(Of DocumentStoreInfoList)

#Region " Constructors "

        Public Sub New()
            ' require use of shared factory methods
        End Sub

#End Region

    End Class

End Namespace
