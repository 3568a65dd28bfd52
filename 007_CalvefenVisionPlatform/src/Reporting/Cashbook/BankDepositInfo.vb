' Holds one bank deposit row for display. BankDepositInfoList calls GetObject once per row, and
' Child_Fetch copies the id and posted date from the reader the caller has already positioned.
Namespace Reporting.Cashbook
    <Serializable()>
    Public Class BankDepositInfo
        Inherits Core.CalvefenReadOnlyBase(Of BankDepositInfo)

        Private _id As Integer
        Private _postedDate As String

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property PostedDate As String
            Get
                Return _postedDate
            End Get
        End Property

        Private Sub New()

        End Sub

        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As BankDepositInfo
            Return Csla.DataPortal.FetchChild(Of BankDepositInfo)(dr)
        End Function

        Private Sub Child_Fetch(ByVal dr As Core.Data.ExtendedSafeDataReader)
            With dr
                _id = .GetInteger("BankDepositId")
                ' ToShortDateString stores the date as text, so the time part is dropped and the
                ' format follows the current culture.
                _postedDate = .GetDateTime("PostedDate").ToShortDateString
            End With
        End Sub

    End Class
End Namespace
