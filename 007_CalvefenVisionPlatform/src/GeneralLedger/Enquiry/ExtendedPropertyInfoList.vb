' Binds the generic extended-property list to accounts by passing the Account type's name to each
' base lookup. Exists and the single-id GetList use the root data portal. The reader overload
' builds the list as a child from property definitions and a reader that is already open.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger.Enquiry

    <Serializable()>
    Public NotInheritable Class ExtendedPropertyInfoList
        Inherits ExtendedPropertyInfoList(Of ExtendedPropertyInfoList)


#Region " Factory Methods "

        Public Sub New()
            'Required By Csla
        End Sub

        Public Shared Shadows Function Exists() As Boolean
            Return ExtendedPropertyInfoList(Of ExtendedPropertyInfoList).Exists(GetType(Account).Name)
        End Function

        ''' <summary>
        ''' Shadows hides the base members of the same name, so callers going through this type
        ''' cannot pass another object type name.
        ''' </summary>
        Friend Shared Shadows Function GetList(ObjectId As Integer) As ExtendedPropertyInfoList
            Return DataPortal.Fetch(Of ExtendedPropertyInfoList)(New ExtendedPropertyInfoCriteria(GetType(Account).Name, ObjectId))
        End Function

        Friend Shared Shadows Function GetList(propertyInfo As List(Of ExtendedPropertyInfo), edr As ExtendedSafeDataReader) As ExtendedPropertyInfoList
            Return DataPortal.FetchChild(Of ExtendedPropertyInfoList)(propertyInfo, edr)
        End Function

#End Region

    End Class

End Namespace
