' Specializes the generic case file history for service requests, with its only added code
' reporting the ServiceRequest object type to the inherited members.
Namespace Service.Enquiry
   <Serializable()> _
   Public NotInheritable Class ServiceRequestCaseFileHistory
      Inherits ContactManagement.Enquiry.CaseFileHistory(Of ServiceRequestCaseFileHistory)

#Region " Overrides "

      Public Overrides ReadOnly Property ObjectType() As Core.Enumerations.ObjectType
         Get
            Return Core.Enumerations.ObjectType.ServiceRequest
         End Get
      End Property

#End Region

   End Class
End Namespace
