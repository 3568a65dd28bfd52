' Specializes the generic change-log list for service requests by choosing the ServiceRequest log
' category that the inherited list members read.
Namespace Service.Enquiry
   <Serializable()> _
   Public NotInheritable Class ServiceRequestChangeLogInfoList
      Inherits Common.Enquiry.ChangeLogInfoList(Of ServiceRequestChangeLogInfoList)

#Region " Overrides "

      ''' <summary>
      ''' Protected, so only the base list and its subclasses can read the chosen log category.
      ''' </summary>
      Protected Overrides ReadOnly Property LogType() As Common.Enquiry.ChangeLogInfoList(Of ServiceRequestChangeLogInfoList).ChangeLogTypes
         Get
            Return Common.Enquiry.ChangeLogInfoList(Of ServiceRequestChangeLogInfoList).ChangeLogTypes.ServiceRequest
         End Get
      End Property

#End Region

   End Class
End Namespace
