' Ties the shared extended-property list to the Customer type by passing its type name as the
' object key. Exists checks whether any such properties are defined. GetList either fetches the
' properties for one object id through the data portal, or builds a child list from already-loaded
' property info and an open reader.
Imports Csla
Imports Calvefen.Vision.Platform.Common

Namespace Debtors.Enquiry
    <Serializable()> Public NotInheritable Class ExtendedPropertyInfoList
        Inherits Common.Enquiry.ExtendedPropertyInfoList(Of ExtendedPropertyInfoList)

#Region "Constructors"

        Public Sub New()

            MyBase.New()

        End Sub

#End Region

#Region "Additional Methods"

        Public Shared Shadows Function Exists() As Boolean
            Return Common.Enquiry.ExtendedPropertyInfoList(Of ExtendedPropertyInfoList).Exists(GetType(Customer).Name)
        End Function

#End Region

#Region "Data Methods"

        Friend Shared Shadows Function GetList(ObjectId As Integer) As ExtendedPropertyInfoList
            Return DataPortal.Fetch(Of ExtendedPropertyInfoList)(New ExtendedPropertyInfoCriteria(GetType(Customer).Name, ObjectId))
        End Function

        Friend Shared Shadows Function GetList(propertyInfo As List(Of Common.Enquiry.ExtendedPropertyInfo), edr As Core.Data.ExtendedSafeDataReader) As ExtendedPropertyInfoList
            ' FetchChild builds the list as a child inside the caller's own fetch, reading from
            ' the reader the caller supplies.
            Return DataPortal.FetchChild(Of ExtendedPropertyInfoList)(propertyInfo, edr)
        End Function

#End Region

    End Class
End Namespace
