' Debtors-side document store list that adds only a public parameterless constructor to its
' generic base.
Imports Calvefen.Vision.Platform.Core

Namespace Debtors.Enquiry
    <Serializable()> Public Class DocumentStoreInfoList
        Inherits Common.Enquiry.DocumentStoreInfoList(Of DocumentStoreInfoList)

#Region "Constructors"

        Public Sub New()

            MyBase.New()

        End Sub

#End Region

    End Class
End Namespace
