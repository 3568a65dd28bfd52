' Binds the shared generic extended property list to fixed assets by passing the FixedAsset type
' name as the object key in every call. Exists forwards that name to the base check, while the two
' GetList overloads fetch either a root list through the data portal or a child list from an
' already open reader.
Imports Csla

Namespace FixedAssets.Enquiry

    <Serializable()> _
    Public NotInheritable Class ExtendedPropertyInfoList
        Inherits Calvefen.Vision.Platform.Common.Enquiry.ExtendedPropertyInfoList(Of ExtendedPropertyInfoList)

#Region " Factory Methods "

        Public Sub New()

            ' require use of factory methods
        End Sub

        Public Shared Function Exists() As Boolean
            Return Common.Enquiry.ExtendedPropertyInfoList(Of ExtendedPropertyInfoList).Exists(GetType(FixedAsset).Name)
        End Function

        Friend Overloads Shared Function GetList(ByVal ObjectId As Integer) As ExtendedPropertyInfoList

            Return DataPortal.Fetch(Of ExtendedPropertyInfoList) _
                    (New Common.Enquiry.ExtendedPropertyInfoList(Of ExtendedPropertyInfoList).ExtendedPropertyInfoCriteria _
                                                            (GetType(FixedAsset).Name, ObjectId))

        End Function

        ''' <summary>
        ''' Child fetch: no new query runs here, so the caller owns the reader, its open state and
        ''' its current position.
        ''' </summary>
        Friend Overloads Shared Function GetList(ByVal propertyInfo As List(Of Common.Enquiry.ExtendedPropertyInfo), ByVal edr As Core.Data.ExtendedSafeDataReader) As ExtendedPropertyInfoList

            Return CSLA.DataPortal.FetchChild(Of ExtendedPropertyInfoList)(propertyInfo, edr)

        End Function

#End Region


    End Class

End Namespace
