' Loads case file sub-categories into a read-only list of lookup items through the CSLA data
' portal, either all of them or only those changed since a given date. The query packs each
' sub-category's linked case file category ids into one text column.
' CaseFileSubCategoryLookupInfo.GetObject then splits that column per row. The list also exposes a
' cache repository named for the sub-category table, with the category table name as its second
' argument.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache

Namespace ContactManagement
    <Serializable()> Public NotInheritable Class CaseFileSubCategoryLookupInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of CaseFileSubCategoryLookupInfoList, CaseFileSubCategoryLookupInfo)

        Private _CacheProperties As CacheRepository = New Core.Cache.CacheRepository("CaseFileSubCategory", New List(Of String) From {"CaseFileCategory"})

        Friend Overrides ReadOnly Property CacheProperities As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

#Region " Constructors "
        Private Sub New()
        End Sub
#End Region

#Region " Data Access "
        Private Overloads Sub DataPortal_Fetch()
            Me.DataPortal_Fetch(New SingleCriteria(Of CaseFileSubCategoryLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of CaseFileSubCategoryLookupInfoList, Date?))
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cn As ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cm As SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    ' The correlated subquery collects the distinct category ids for the row, and
                    ' FOR XML PATH('') joins them as ",3,7". STUFF drops the leading comma to give
                    ' "3,7", and ISNULL puts in "-2" when there are none.
                    cm.CommandText = "SELECT *, ISNULL(STUFF((SELECT DISTINCT ',' + CONVERT(NVARCHAR(10), CaseFileCategoryId) FROM [crm].[CaseFileSubCategoryCaseFile] C WHERE SC.CaseFileSubCategoryId = C.CaseFileSubCategoryId FOR XML PATH('')), 1, 1, ''), '-2') AS CaseFileCategories FROM [crm].[CaseFileSubCategory] SC"
                    ' The filter is appended after the SC alias, so it applies to sub-category
                    ' rows. An empty date leaves it off and loads every row.
                    If criteria.Value.HasValue Then
                        cm.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
                        While (dr.Read)
                            Add(CaseFileSubCategoryLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub
#End Region

    End Class

End Namespace
