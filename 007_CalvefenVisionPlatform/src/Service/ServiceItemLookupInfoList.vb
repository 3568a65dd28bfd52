' Loads all service items, or only those changed since a given date, as read-only lookup entries
' using an inline SQL query. The parameterless fetch passes an empty date criteria into the main
' fetch. That fetch builds the SELECT, appends a date filter when one is given, and hands each row
' to ServiceItemLookupInfo.GetObject.
Imports Csla
Imports Csla.Security
Imports Csla.Data
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.CoreExtensions

Namespace Service

    <Serializable()> _
    Public NotInheritable Class ServiceItemLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceItemLookupInfoList, ServiceItemLookupInfo)

        Friend Overrides ReadOnly Property CacheProperities As Core.Cache.CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

        ''' <summary>
        ''' Uses the ServiceItem name with no related names, unlike the repository in
        ''' ServiceItemInfoList.
        ''' </summary>
        Private _CacheProperties As New Core.Cache.CacheRepository("ServiceItem", Nothing)

#Region " Factory Methods "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of ServiceItemLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of ServiceItemLookupInfoList, Date?))

            Me.IsReadOnly = False
            ' Unlocks the list and mutes change events for the load; both are reversed once the
            ' connection is released.
            Me.RaiseListChangedEvents = False

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text

                    ' The column and table names are fixed literals formatted into the text, so it
                    ' reads SELECT ServiceItemId, Code, Description, IsActive, CustomerId,
                    ' UniqueIdentifier FROM [sv].[ServiceItem]. Only the date travels as a
                    ' parameter.
                    cmd.CommandText = String.Format("SELECT {0},
									                   {1},
									                   {2},
									                   {3},
                                     {4},
                                     {5}
								                FROM {6}", _
                                                    "ServiceItemId", _
                                                    "Code", _
                                                    "Description", _
                                                    "IsActive", _
                                                    "CustomerId", _
                                                    "UniqueIdentifier", _
                                                    "[sv].[ServiceItem]")

                    If criteria.Value IsNot Nothing Then

                        ' For example, with a date set the text gains WHERE LastModifiedOn >=
                        ' @LastRetrievalDate, so rows modified exactly at that moment are
                        ' included; with Nothing every row is returned.
                        cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate",
                                  "LastModifiedOn")

                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(ServiceItemLookupInfo.GetObject(dr))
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
