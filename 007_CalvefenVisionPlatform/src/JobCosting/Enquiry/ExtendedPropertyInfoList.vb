' Job-specific extended property list that fixes the object kind to the Job type name when
' checking for or fetching extended properties.
Imports Csla

Namespace JobCosting.Enquiry

    <Serializable()> _
    Public NotInheritable Class ExtendedPropertyInfoList
        Inherits Common.Enquiry.ExtendedPropertyInfoList(Of ExtendedPropertyInfoList)

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Asks the base whether extended properties exist for the Job type name.
        ''' </summary>
        Public Shared Function Exists() As Boolean

            Return Common.Enquiry.ExtendedPropertyInfoList(Of ExtendedPropertyInfoList).Exists(GetType(Job).Name)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Root data portal fetch for one job's values.
        ''' </summary>
        Friend Shared Function GetList(ByVal ObjectId As Integer) As ExtendedPropertyInfoList

            Return DataPortal.Fetch(Of ExtendedPropertyInfoList) _
                (New ExtendedPropertyInfoList.ExtendedPropertyInfoCriteria(GetType(Job).Name, ObjectId))

        End Function

        ''' <summary>
        ''' Child fetch that fills the list from descriptors and an already open reader.
        ''' </summary>
        Friend Shared Function GetList(ByVal propertyInfo As List(Of Common.Enquiry.ExtendedPropertyInfo), _
            ByVal edr As Core.Data.ExtendedSafeDataReader) As ExtendedPropertyInfoList

            Return DataPortal.FetchChild(Of ExtendedPropertyInfoList) _
                (propertyInfo, edr)

        End Function

#End Region

    End Class

End Namespace
