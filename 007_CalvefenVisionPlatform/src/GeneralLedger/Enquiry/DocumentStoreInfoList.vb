' Closes the generic document store list over this type for general-ledger use.
Imports Calvefen.Vision.Platform.Common.Enquiry


Namespace GeneralLedger.Enquiry

<Serializable()> _
Public Class DocumentStoreInfoList
    Inherits DocumentStoreInfoList(Of DocumentStoreInfoList)

End Class
End Namespace
