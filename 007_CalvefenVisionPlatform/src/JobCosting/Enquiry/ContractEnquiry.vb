' Job-specific contract enquiry built on the common generic contract enquiry; its only change is
' answering ObjectType with Job.
Namespace JobCosting.Enquiry

    <Serializable()> _
    Public Class ContractEnquiry
        Inherits Common.Enquiry.ContractEnquiry(Of ContractEnquiry)

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Private and never reassigned in this class, so ObjectType stays Job.
        ''' </summary>
        Private _ObjectType As Core.Enumerations.ObjectType = Core.Enumerations.ObjectType.Job

        Public Overrides ReadOnly Property ObjectType() As Core.Enumerations.ObjectType
            Get
                Return _ObjectType
            End Get
        End Property

#End Region

    End Class

End Namespace
