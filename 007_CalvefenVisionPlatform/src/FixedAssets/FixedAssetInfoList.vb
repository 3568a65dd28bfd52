' Loads the read-only list of fixed assets from one stored procedure call that returns two result
' sets. The first is handed to CustomFields.InitFields under the FixedAsset type name, and the
' second holds one row per asset, each turned into a FixedAssetInfo item. While filling, the list
' unlocks itself and silences change notifications, then restores both. A list-level
' ExtendedProperties is built only for users with extended property enquiry access.
Imports Csla

Imports Calvefen.Vision.Platform.Core
Imports data = Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core.Cache


Namespace FixedAssets

  <Serializable()> _
Public NotInheritable Class FixedAssetInfoList
    Inherits CalvefenReadOnlyListBase(Of FixedAssetInfoList, FixedAssetInfo)
        Implements IExtendedPropertyInfoList

#Region " Business Methods "

#Region " Properties "

    Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties


    ''' <summary>
    ''' Ties this list to the cache name FixedAsset along with eight related names, such as groups,
    ''' locations and suppliers, which match the lookups whose codes the asset rows display.
    ''' </summary>
    Friend Overrides ReadOnly Property CacheProperities As CacheRepository
        Get
            Return _cacheProperties
        End Get
    End Property
    Dim _cacheProperties As New CacheRepository(
                            "FixedAsset",
                            New List(Of String) From {
                            "FixedAssetGroup",
                            "AssetType",
                            "SortCode",
                            "PropertyType",
                            "Custodian",
                            "FixedAssetLocation",
                            "Supplier",
                            "AssetCondition"})
#End Region

#End Region

#Region " Factory Methods "

    Private Sub New()

    End Sub

    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of FixedAssetInfoList, Nullable(Of Date))(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of FixedAssetInfoList, Nullable(Of Date)))

        Me.IsReadOnly = False
        MyBase.RaiseListChangedEvents = False

        Using ctx = data.ConnectionManager.GetCompanyManager(data.ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[fa].[getFixedAssetInfo]"
                cmd.CommandTimeout = data.Database.DefaultExtendedCommandTimeOut

                ' The date parameter is added only when the criterion has a value; without it, the
                ' procedure gets no date at all.
                If criteria.Value.HasValue Then
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using edr As New data.ExtendedSafeDataReader(cmd.ExecuteReader())

                    ' Must run on the first result set before NextResult. Each FixedAssetInfo
                    ' later reads its own custom field values from the asset rows.
                    CustomFields(Of FixedAssetInfo).InitFields(GetType(FixedAsset).Name, edr)

                    ' This assigns the ExtendedProperties auto property's backing field, because
                    ' VB names ignore case.
                    If Enquiry.ExtendedPropertyInfoList.CanAccess Then _
                       _extendedProperties = DataPortal.FetchChild(Of CustomFields(Of FixedAssetInfo))()


                    edr.NextResult()
                    While edr.Read
                        Me.Add(FixedAssetInfo.GetObject(edr))
                    End While

                End Using
            End Using
        End Using

        ' Locking the list again after the load keeps callers from adding or removing items.
        Me.IsReadOnly = True
        MyBase.RaiseListChangedEvents = True

    End Sub

#End Region

End Class

End Namespace
