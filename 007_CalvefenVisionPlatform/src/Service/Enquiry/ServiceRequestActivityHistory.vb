' Specializes the generic activity history for service requests, with its only added code
' reporting the ServiceRequest object type to the inherited members.
Namespace Service.Enquiry
   <Serializable()> _
   Public NotInheritable Class ServiceRequestActivityHistory
      Inherits ContactManagement.Enquiry.ActivityHistory(Of ServiceRequestActivityHistory)

#Region " Overrides "

      ''' <summary>
      ''' Sealed class, so this object type cannot be changed by a further subclass.
      ''' </summary>
      Public Overrides ReadOnly Property ObjectType() As Core.Enumerations.ObjectType
         Get
            Return Core.Enumerations.ObjectType.ServiceRequest
         End Get
      End Property

#End Region
   End Class
End Namespace
