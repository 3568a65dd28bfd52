' Exposes the generic extended-property list for service items, keying every lookup by the
' ServiceItem type name rather than this class's own name. It can check whether such properties
' exist, fetch them through the data portal for one object id, or build them as a child from
' property definitions that are already loaded and an open reader.
Imports Calvefen.Vision.Platform.Common.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Csla

Namespace Service.Enquiry

  ''' <summary>
  ''' Load parts for enquiry
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class ExtendedPropertyInfoList
    Inherits ExtendedPropertyInfoList(Of ExtendedPropertyInfoList)

#Region " Factory Methods "

    ''' <summary>
    ''' Does the object have extended properties?
    ''' </summary>
    Public Shared Shadows Function Exists() As Boolean
      Return ExtendedPropertyInfoList(Of ExtendedPropertyInfoList).Exists(GetType(ServiceItem).Name)
    End Function

    Friend Shared Shadows Function GetList(ByVal objectId As Integer) As ExtendedPropertyInfoList
      Return CSLA.DataPortal.Fetch(Of ExtendedPropertyInfoList)(New ExtendedPropertyInfoCriteria(GetType(ServiceItem).Name, objectId))
    End Function

    Friend Shared Shadows Function GetList(ByVal propertyInfo As List(Of Common.Enquiry.ExtendedPropertyInfo), ByVal edr As ExtendedSafeDataReader) As ExtendedPropertyInfoList
      ' The child fetch reuses the caller's reader and definitions instead of running its own
      ' query.
      Return Csla.DataPortal.FetchChild(Of ExtendedPropertyInfoList)(propertyInfo, edr)
    End Function

#End Region

  End Class

End Namespace
