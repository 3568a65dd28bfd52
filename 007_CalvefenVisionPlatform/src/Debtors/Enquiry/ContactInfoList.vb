' Loads a customer's contacts through the CSLA data portal and turns them into semicolon-separated
' email address strings. GetList fetches the contacts for one customer id. GetEmailList and
' GetStatementEmailList each call GetList, filter the contacts, and join the emails.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Enquiry
    <Serializable()> Public NotInheritable Class ContactInfoList
        Inherits Common.Enquiry.ContactInfoList(Of ContactInfoList)

#Region "Constructors"

        Public Sub New()

            MyBase.New()

        End Sub

#End Region

#Region "Data Methods"

        Friend Shared Shadows Function GetList(Id As Integer) As ContactInfoList

            ' The criteria fixes the contact type to Customer, so the id is always read as a
            ' customer id.
            Return DataPortal.Fetch(Of ContactInfoList)(New ContactCriteria(Common.ContactList.ContactType.Customer, Id))

        End Function

#End Region

#Region "Additional Methods"

        Public Shared Function GetEmailList(transactiontype As Core.Enumerations.TransactionType, customerId As Integer) As String
            Dim lst = GetList(customerId)
            ' A contact qualifies when its TransactionDocuments contains the friendly form of the
            ' transaction type's general ("g") enum name and its email is not blank after
            ' trimming. A whitespace-only email is therefore skipped, but qualifying emails are
            ' joined untrimmed.
            Return ((From e As Common.Enquiry.ContactInfo In lst.Where(Function(b) _
                                                                              b.TransactionDocuments.Contains(
                                                                              transactiontype.ToString("g").ToFriendlyName) AndAlso
                                                                              b.Email.Trim <> String.Empty) Select e.Email).ToList).ToDelimeterSeparatedString(";")
        End Function

        Public Shared Function GetStatementEmailList(customerId As Integer) As String
            Dim lst = GetList(customerId)
            ' Uses the SendStatement flag instead of document types.
            Return ((From e As Common.Enquiry.ContactInfo In lst.Where(Function(b) _
                                                                              b.SendStatement AndAlso
                                                                              b.Email.Trim <> String.Empty) Select e.Email).ToList).ToDelimeterSeparatedString(";")
        End Function

#End Region

    End Class
End Namespace
