' Supplies the extended-property list for service models, keyed by the type name of ServiceModel.
' Exists asks whether any such property is defined. The two GetList overloads either fetch a list
' for one model id through the data portal, or build one as a child from a reader that a parent
' fetch already holds.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service.Enquiry

    <Serializable()> _
  Public NotInheritable Class ModelExtendedPropertyInfoList
        Inherits ExtendedPropertyInfoList(Of ModelExtendedPropertyInfoList)



#Region " Authorization Rules "

#End Region

#Region " Business Methods "
        ''' <summary>
        ''' Check the existence of at least one extended property on service models
        ''' </summary>
        Public Shared Shadows Function Exists() As Boolean
            Return ExtendedPropertyInfoList(Of ModelExtendedPropertyInfoList).Exists(GetType(ServiceModel).Name)
        End Function
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Shadows hides the inherited static factories, so callers get this concrete list type.
        ''' The criteria pairs the ServiceModel type name with the model id.
        ''' </summary>
        Friend Shared Shadows Function GetList(objectId As Integer) As ModelExtendedPropertyInfoList
            Return DataPortal.Fetch(Of ModelExtendedPropertyInfoList)(New ExtendedPropertyInfoCriteria(GetType(ServiceModel).Name, objectId))
        End Function

        Friend Shared Shadows Function GetList(ByVal propertyInfo As List(Of ExtendedPropertyInfo), ByVal edr As ExtendedSafeDataReader) As ModelExtendedPropertyInfoList
            Return DataPortal.FetchChild(Of ModelExtendedPropertyInfoList)(propertyInfo, edr)
        End Function

#End Region

    End Class

End Namespace
