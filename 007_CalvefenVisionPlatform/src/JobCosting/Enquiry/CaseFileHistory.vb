' Job-specific case file history that inherits all behaviour from the contact-management version
' and reports Job as its ObjectType.
Namespace JobCosting.Enquiry

    Public Class CaseFileHistory
        Inherits ContactManagement.Enquiry.CaseFileHistory(Of CaseFileHistory)

        Public Overrides ReadOnly Property ObjectType() As Core.Enumerations.ObjectType
            Get

                Return Core.Enumerations.ObjectType.Job

            End Get
        End Property

    End Class

End Namespace
