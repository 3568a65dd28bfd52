' Ties the common extended-property enquiry list to suppliers by passing the Supplier type name as
' the object-type key to every lookup.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Enquiry

    <Serializable()> Public NotInheritable Class ExtendedPropertyInfoList
        Inherits Common.Enquiry.ExtendedPropertyInfoList(Of ExtendedPropertyInfoList)

        Public Sub New()
        End Sub

#Region " Common - Shared Methods "

        ''' <summary>
        ''' Asks the base class whether extended properties exist for the Supplier type name.
        ''' </summary>
        Public Shared Function Exists() As Boolean
            Return Common.Enquiry.ExtendedPropertyInfoList(Of ExtendedPropertyInfoList).Exists(GetType(Supplier).Name)
        End Function
#End Region

#Region " Criteria "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Root fetch of the property values belonging to one supplier object id.
        ''' </summary>
        Friend Overloads Shared Function GetList(ByVal ObjectId As Integer) As ExtendedPropertyInfoList
            Return DataPortal.Fetch(Of ExtendedPropertyInfoList)(New ExtendedPropertyInfoCriteria(GetType(Supplier).Name, ObjectId))
        End Function

        Friend Overloads Shared Function GetList(ByVal propertyInfo As List(Of Common.Enquiry.ExtendedPropertyInfo), ByVal edr As ExtendedSafeDataReader) As ExtendedPropertyInfoList
            ' Packs the property definitions and the reader into one object array, passed as the
            ' single child-fetch argument.
            Return DataPortal.FetchChild(Of ExtendedPropertyInfoList)(New Object() {propertyInfo, edr})
        End Function
#End Region

    End Class
End Namespace
