' Closes the generic document list over this type for general-ledger use.
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace GeneralLedger.Enquiry

<Serializable()> Public Class DocumentInfoList
    Inherits DocumentInfoList(Of DocumentInfoList)

End Class
End Namespace
