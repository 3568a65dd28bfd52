' Loads tax codes into a read-only list of TaxCodeInfo items, one item per row of [cm].[TaxCode].
' A self LEFT OUTER JOIN adds each row's base code and description under the aliases TaxCodeInfo
' reads. An optional date criterion limits the load to recently modified rows.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Exceptions
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache

Namespace Common

    <Serializable()> _
    Public NotInheritable Class TaxCodeInfoList
        Inherits CalvefenReadOnlyListBase(Of TaxCodeInfoList, TaxCodeInfo)

#Region " Properties "

        ''' <summary>
        ''' Cache entry named "TaxCode", the same name TaxCodeLookupInfoList uses.
        ''' </summary>
        Private _CacheProperties As New CacheRepository("TaxCode", Nothing)
        Friend Overrides ReadOnly Property CacheProperities() As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The parameterless fetch passes a null date, so no WHERE clause is added and every row is
        ''' loaded.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of TaxCodeInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of TaxCodeInfoList, Date?))

            ' The list is unlocked and change events are muted while items are added, so adding
            ' rows does not raise a list-changed event for each one; both settings are restored
            ' after loading.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = manager.Connection.CreateCommand

                    Dim sql As String

                    command.CommandType = CommandType.Text

                    sql = "SELECT T.{0}, T.{1}, T.{2}, T.{3}, T.{4}, BT.{1} AS BaseTaxCode, BT.{2} AS BaseTaxDescription, T.{5}, T.{6}, T.{7} FROM {8} T LEFT OUTER JOIN {8} BT ON T.{4} = BT.{0} "

                    command.CommandText = String.Format(sql, "TaxCodeId", "Code", "Description", "TaxRate", "BaseTaxCodeId", "IsActive", "TaxCalculationOrderId", "Threshold", _
                                                        "[cm].[TaxCode]")

                    If criteria.Value.HasValue Then
                        ' Rows with LastModifiedOn equal to or later than the given date are
                        ' returned, so a row modified exactly at that time is included.
                        command.CommandText &= String.Format(" WHERE T.{0} >= @LastRetrievalDate", "LastModifiedOn")
                        command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Me.Add(TaxCodeInfo.GetObject(dr))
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
