Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.ContactManagement

Namespace GeneralLedger.Enquiry

    ''' <summary>
    ''' Define object type for GL Account Activity History
    ''' </summary>
    <Serializable()> _
    Public Class ActivityHistory
        Inherits Platform.ContactManagement.Enquiry.ActivityHistory(Of ActivityHistory)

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
