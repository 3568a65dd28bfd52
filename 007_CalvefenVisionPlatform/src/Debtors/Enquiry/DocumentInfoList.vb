' Closes the shared generic document list over itself, which gives debtors enquiries a concrete,
' non-inheritable type that inherits all its behaviour.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Extensions
Imports CSLA

Namespace Debtors.Enquiry

    <Serializable()> _
    Public NotInheritable Class DocumentInfoList

        Inherits Global.Calvefen.Vision.Platform.Common.Enquiry.DocumentInfoList(Of DocumentInfoList)

    End Class

End Namespace
