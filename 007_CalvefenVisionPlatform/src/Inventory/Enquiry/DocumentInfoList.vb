Namespace Inventory.Enquiry

    ''' <summary>
    ''' All behaviour comes from the generic base; this only fixes the type.
    ''' </summary>
    <Serializable()>
    Public Class DocumentInfoList
        Inherits Common.Enquiry.DocumentInfoList(Of DocumentInfoList)

#Region " Constructors "

        Public Sub New()
            ' require use of shared factory methods
        End Sub

#End Region

    End Class

End Namespace
