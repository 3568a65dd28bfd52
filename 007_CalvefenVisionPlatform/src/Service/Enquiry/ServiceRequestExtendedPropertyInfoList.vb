Imports Csla

Namespace Service.Enquiry
   <Serializable()> _
   Public NotInheritable Class ServiceRequestExtendedPropertyInfoList
      Inherits Common.Enquiry.ExtendedPropertyInfoList(Of ServiceRequestExtendedPropertyInfoList)


      ''' <summary>
      ''' Determine if class has extended properties defined
      ''' </summary>
      ''' <returns>True if extended properties are defined</returns>
      Public Overloads Shared Function Exists() As Boolean
         ' The ServiceRequest class name is the lookup key, so renaming that class changes which
         ' definitions are found.
         Return Exists(GetType(ServiceRequest).Name)
      End Function

#Region " Factory Methods "

      ''' <summary>
      ''' Get a list of extended property information for a given object (ServiceRequest)
      ''' </summary>
      ''' <param name="objectId">ID of the object to retrieve property information for</param>
      ''' <returns>List of extended property information objects</returns>
      Friend Overloads Shared Function GetList(ByVal objectId As Integer) As ServiceRequestExtendedPropertyInfoList
         ' Root fetch through the data portal, keyed by the same type name plus the object ID.
         Return DataPortal.Fetch(Of ServiceRequestExtendedPropertyInfoList)( _
               New ExtendedPropertyInfoCriteria(GetType(ServiceRequest).Name, objectId))
      End Function

      ''' <summary>
      ''' Get a list of extended property information objects from a list of property definitions
      ''' </summary>
      ''' <param name="propertyInfo">List of extended properties to fetch</param>
      ''' <param name="edr">SafeDataReader containing property values</param>
      ''' <returns>List of extended property information objects</returns>
      Friend Overloads Shared Function GetList(ByVal propertyInfo As List(Of Common.Enquiry.ExtendedPropertyInfo), ByVal edr As Core.Data.ExtendedSafeDataReader) As ServiceRequestExtendedPropertyInfoList
         ' A child fetch runs in the caller's context, so values are read from the reader the
         ' caller already holds rather than from a new query.
         Return DataPortal.FetchChild(Of ServiceRequestExtendedPropertyInfoList)(New Object() {propertyInfo, edr})
      End Function

#End Region

   End Class
End Namespace
