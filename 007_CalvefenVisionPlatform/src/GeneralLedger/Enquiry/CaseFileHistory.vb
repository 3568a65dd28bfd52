Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.ContactManagement

Namespace GeneralLedger.Enquiry

    ''' <summary>
    ''' Define object type for GL Account Case File History
    ''' </summary>
    <Serializable()> _
    Public Class CaseFileHistory
        Inherits Platform.ContactManagement.Enquiry.CaseFileHistory(Of CaseFileHistory)

#Region " Properties "

        'Fixed ObjectType for GL Accounts
        Public Overrides ReadOnly Property ObjectType() As ObjectType
            Get
                ' Always Account, with no backing field, so instances cannot report any other
                ' object type.
                Return Core.Enumerations.ObjectType.Account
            End Get
        End Property

#End Region

    End Class

End Namespace
