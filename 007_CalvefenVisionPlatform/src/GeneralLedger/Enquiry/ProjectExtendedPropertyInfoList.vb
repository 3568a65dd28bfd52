' Binds two common enquiry lists to the Project object type. The change-log list only supplies the
' Project log type to its generic base. The extended-property list uses the Project type name as
' its key, both to test for existing definitions and to build fetch criteria. It can be loaded as
' a root object by object id, or as a child from an already open reader with supplied property
' definitions.
Imports Csla
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace GeneralLedger.Enquiry

    Public Class ProjectChangeLogInfoList
        Inherits Common.Enquiry.ChangeLogInfoList(Of ProjectChangeLogInfoList)

        Public Sub New()
            ' Require use of factory methods.
        End Sub

        Protected Overrides ReadOnly Property LogType() As ChangeLogTypes
            Get
                Return ChangeLogTypes.Project
            End Get
        End Property
    End Class

    <Serializable()>
    Public Class ProjectExtendedPropertyInfoList
        Inherits Common.Enquiry.ExtendedPropertyInfoList(Of ProjectExtendedPropertyInfoList)

        Public Sub New()
            ' Require use of factory methods.
        End Sub

        Public Shared Function Exists() As Boolean
            ' The key is the class name of Project, so renaming that class changes which stored
            ' definitions match.
            Return ExtendedPropertyInfoList(Of ProjectExtendedPropertyInfoList).Exists(GetType(Project).Name)
        End Function

        Friend Overloads Shared Function GetList(ByVal ObjectId As Integer) As ProjectExtendedPropertyInfoList
            ' Root fetch through the data portal, keyed by the Project type name and the given
            ' object id.
            Return DataPortal.Fetch(Of ProjectExtendedPropertyInfoList)(New ExtendedPropertyInfoCriteria(GetType(Project).Name, ObjectId))
        End Function

        Friend Overloads Shared Function GetList(ByVal propertyInfo As List(Of Common.Enquiry.ExtendedPropertyInfo), ByVal edr As Core.Data.ExtendedSafeDataReader) As ProjectExtendedPropertyInfoList
            ' Child fetch that reads from the caller's reader, which must already be positioned on
            ' the extended-property rows.
            Return DataPortal.FetchChild(Of ProjectExtendedPropertyInfoList)(propertyInfo, edr)
        End Function

    End Class

End Namespace
