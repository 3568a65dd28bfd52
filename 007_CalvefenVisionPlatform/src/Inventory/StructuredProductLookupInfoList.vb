' Loads the read-only list of structured product lookup entries from [ic].[StructuredProduct]
' through the data portal, and creates a CacheRepository named "StructuredProduct" that it exposes
' through CacheProperities. The parameterless fetch loads every row, while the date-criteria fetch
' narrows the result to rows modified on or after that date. StructuredProductLookupInfo.GetObject
' turns each row into an item.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache

Namespace Inventory

  <Serializable()>
  Public NotInheritable Class StructuredProductLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of StructuredProductLookupInfoList, StructuredProductLookupInfo)

#Region " Properties "

    Friend Overrides ReadOnly Property CacheProperities As CacheRepository
      Get
        Return _CacheProperties
      End Get
    End Property
    Private _CacheProperties As CacheRepository
#End Region

#Region " Methods "

#End Region

#Region " Criteria "

#End Region

#Region " Factory Methods "
    Private Sub New()
        _CacheProperties = New CacheRepository("StructuredProduct", Nothing)
    End Sub


    Private Overloads Sub DataPortal_Fetch()
      ' A Nothing date means no WHERE clause is added, so this path returns the whole table.
      Me.DataPortal_Fetch(New SingleCriteria(Of StructuredProductLookupInfoList, Date?)(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of StructuredProductLookupInfoList, Date?))
        ' The list must be writable for Add to succeed, and list-changed notifications are
        ' suppressed so binders do not react to each row; both settings are restored after
        ' loading.
        MyBase.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = mgr.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                ' The base text ends with a space so an appended WHERE clause stays separated,
                ' giving for example "... FROM [ic].[StructuredProduct]  WHERE LastModifiedOn >=
                ' @LastRetrievalDate".
                cmd.CommandText = String.Format("SELECT {0},{1},{2},{3},{4} FROM {5} ", "StructuredProductId",
                                                "Code", "Description",
                                                "IsActive", "IsDiminishingStock",
                                                "[ic].[StructuredProduct]")
                If criteria.Value.HasValue Then
                    cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If
                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                    While dr.Read()
                        Me.Add(StructuredProductLookupInfo.GetObject(dr))
                    End While
                End Using
            End Using
        End Using

        MyBase.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub
#End Region

  End Class

End Namespace
