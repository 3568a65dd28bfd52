' Creditor subclasses of the common document and document-store enquiry lists, each naming itself
' as the generic argument.
Namespace Creditors.Enquiry
    <Serializable()> Public Class DocumentInfoList
        Inherits Common.Enquiry.DocumentInfoList(Of DocumentInfoList)
    End Class

    <Serializable()> Public Class DocumentStoreInfoList
        Inherits Common.Enquiry.DocumentStoreInfoList(Of DocumentStoreInfoList)

    End Class
End Namespace
