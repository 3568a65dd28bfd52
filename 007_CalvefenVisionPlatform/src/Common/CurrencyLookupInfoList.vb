' Read-only list of currency lookup items covering every row of [gl].[Currency], base and inactive
' currencies included. The parameterless fetch forwards a Nothing date to load everything. A date
' restricts the rows to those modified on or after it. Rows become CurrencyLookupInfo items one by
' one from the open reader, and the list hands a CacheRepository to its base class.
Imports System.ComponentModel
Imports System.Data.SqlClient

Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security

Imports System
Imports Calvefen.Vision.Platform.Core.Exception
Imports System.Data

Namespace Common

    <Serializable()> _
    Public NotInheritable Class CurrencyLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of CurrencyLookupInfoList, CurrencyLookupInfo)

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Built once per list instance from "Currency" and Nothing, and returned as is by
        ''' CacheProperities.
        ''' </summary>
        Private _CacheProperties As CacheRepository = New CacheRepository("Currency", Nothing)

        Friend Overrides ReadOnly Property CacheProperities() As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property


#End Region

#Region " Constructors "


        Private Sub New()
            ' Use Factory Methods

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Forwards a Nothing date, so the query runs without a WHERE clause and returns the whole
        ''' table.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()

            DataPortal_Fetch(New SingleCriteria(Of CurrencyLookupInfoList, Nullable(Of DateTime))(Nothing))

        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CurrencyLookupInfoList, Nullable(Of DateTime)))

            ' Unlocks the list and silences change events for the load; both are restored once the
            ' reader is closed.
            Me.IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Expands to SELECT CurrencyId, Code, Description ,IsActive FROM
                    ' [gl].[Currency] with no filter, unlike CurrencyInfoList. The four names must
                    ' match what CurrencyLookupInfo.Child_Fetch reads.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2} ,{3} " & _
                                                    "FROM {4} ", "CurrencyId", "Code", "Description", "IsActive",
                                                    "[gl].[Currency]")

                    ' The base query has no WHERE, so the date filter starts one; the trailing
                    ' space after the table name keeps the appended text separate.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While dr.Read()
                            Me.Add(CurrencyLookupInfo.GetObject(dr))
                        End While
                    End Using

                End Using
            End Using

            Me.IsReadOnly = True
            RaiseListChangedEvents = True


        End Sub

#End Region

    End Class

End Namespace
