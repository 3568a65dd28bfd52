' Job-specific activity history enquiry that uses the contact-management activity history
' unchanged, except that its ObjectType is Job.
Namespace JobCosting.Enquiry

    <Serializable()> _
    Public Class ActivityHistory
        Inherits ContactManagement.Enquiry.ActivityHistory(Of ActivityHistory)

#Region " Business Properties and Methods "

        Public Overrides ReadOnly Property ObjectType() As Core.Enumerations.ObjectType
            Get
                Return Core.Enumerations.ObjectType.Job
            End Get
        End Property

#End Region

    End Class

End Namespace
