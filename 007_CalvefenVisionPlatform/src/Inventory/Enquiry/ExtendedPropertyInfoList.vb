' Product-specific list of extended properties, built on the common generic list, where each query
' is keyed by the Product type's short name.
Imports Csla

Namespace Inventory.Enquiry

    <Serializable()> _
    Public NotInheritable Class ExtendedPropertyInfoList
        Inherits Common.Enquiry.ExtendedPropertyInfoList(Of ExtendedPropertyInfoList)

#Region " Factory Methods "

        ''' <summary>
        ''' Fetches through the data portal, using criteria that pair the Product type name with the
        ''' given object id.
        ''' </summary>
        Friend Overloads Shared Function GetList(ByVal ObjectId As Integer) As ExtendedPropertyInfoList
            Return DataPortal.Fetch(Of ExtendedPropertyInfoList)(New ExtendedPropertyInfoCriteria(GetType(Product).Name, ObjectId))
        End Function


        ''' <summary>
        ''' Builds the list as a child from property definitions that are already loaded and a
        ''' reader that is already open, so no separate fetch runs.
        ''' </summary>
        Friend Overloads Shared Function GetList(ByVal propertyInfo As List(Of Common.Enquiry.ExtendedPropertyInfo), ByVal edr As Core.Data.ExtendedSafeDataReader) As ExtendedPropertyInfoList
            Return DataPortal.FetchChild(Of ExtendedPropertyInfoList)(propertyInfo, edr)
        End Function

#End Region

#Region " Public Methods "

        Public Overloads Shared Function Exists() As Boolean
            Return Exists(GetType(Product).Name)
        End Function

#End Region

    End Class

End Namespace
