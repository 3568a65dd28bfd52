' Looks up supplier contacts and joins their email addresses into semicolon-separated strings.
' Both email methods call GetList afresh, so each call does its own data-portal fetch, and both
' skip contacts whose email is blank after trimming.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Enquiry

    <Serializable()> Public NotInheritable Class ContactInfoList
        Inherits Common.Enquiry.ContactInfoList(Of ContactInfoList)

        Public Sub New()
        End Sub

#Region " Criteria "

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Fetches contacts of the Supplier contact type for the given supplier id.
        ''' </summary>
        Friend Shared Function GetList(ByVal Id As Integer) As ContactInfoList
            Return DataPortal.Fetch(Of ContactInfoList)(New ContactCriteria(Common.ContactList.ContactType.Supplier, Id))
        End Function
#End Region

        ''' <summary>
        ''' Gets an email string seperated by ";" if there is more than one
        ''' </summary>
        ''' <param name="transactiontype">The type of transaction</param>
        ''' <returns>string</returns>
        ''' <remarks></remarks>
        Public Shared Function GetEmailList(ByVal transactiontype As TransactionType, ByVal supplierId As Integer) As String
            Dim contactlist = GetList(supplierId)
            ' Matches the enum member's name, converted by ToFriendlyName, against each contact's
            ' TransactionDocuments.
            Return contactlist.Where(Function(b) b.TransactionDocuments.Contains(transactiontype.ToString("g").ToFriendlyName) AndAlso b.Email.Trim <> "").Select(Function(e) e.Email).ToList.ToDelimeterSeparatedString(";")
        End Function

        Public Shared Function GetStatementEmailList(ByVal supplierId As Integer) As String
            Dim contactlist = GetList(supplierId)
            ' Selects contacts by their SendStatement flag instead of by transaction type.
            Return contactlist.Where(Function(b) b.SendStatement AndAlso b.Email.Trim <> "").Select(Function(e) e.Email).ToList.ToDelimeterSeparatedString(";")
        End Function

    End Class
End Namespace
