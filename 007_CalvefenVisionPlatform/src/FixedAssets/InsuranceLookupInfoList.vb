' Read-only list of InsuranceLookupInfo items read straight from [fa].[Insurance], each carrying
' only an id, code, description and active flag. Without a date every row is returned; with one,
' only rows whose LastModifiedOn is on or after that date. Loading follows the same pattern as
' InsuranceInfoList: unlock the list, mute change events, add one item per reader row, then lock
' it again.
Imports System.Collections.Generic
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security

Namespace FixedAssets
''' -----------------------------------------------------------------------------
''' Project	 : Platform
''' Class	 : InsuranceLookupInfoList
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' A read-only list of <see cref="InsuranceLookupInfo" /> objects.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
<Serializable()>
Public NotInheritable Class InsuranceLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of InsuranceLookupInfoList, InsuranceLookupInfo)

#Region " Business Methods "

    ''' <summary>
    ''' Unlike InsuranceInfoList, only "InsuranceType" is listed alongside the "Insurance" key.
    ''' </summary>
    Dim _CacheProperties As New CacheRepository("Insurance", New List(Of String) From {"InsuranceType"})
    Friend Overrides ReadOnly Property CacheProperities() As CacheRepository
        Get
            Return _CacheProperties
        End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region " Data Access "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads the <see cref="InsuranceLookupInfoList"/> collection.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub DataPortal_Fetch()

        ' Nothing gives a criterion without a value, so no WHERE clause is added and all rows
        ' load.
        DataPortal_Fetch(New SingleCriteria(Of InsuranceLookupInfoList, Date?)(Nothing))

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads the <see cref="InsuranceLookupInfoList"/> collection.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of InsuranceLookupInfoList, Date?))

        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using coreManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlClient.SqlCommand = coreManager.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' The text starts as "SELECT * FROM [fa].[Insurance]" with no trailing space,
                ' which is why the appended filter begins with a space.
                cmd.CommandText = String.Format("SELECT * " & vbCrLf & _
                                                "                              FROM {0}", _
                                                "[fa].[Insurance]")

                If (criteria.Value.HasValue) Then
                    ' With a date, the text ends "FROM [fa].[Insurance] WHERE LastModifiedOn >=
                    ' @LastRetrievalDate". The comparison is inclusive, so a row modified at
                    ' exactly that instant is returned.
                    cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using edr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader())
                    While edr.Read
                        ' Each row becomes an item through InsuranceLookupInfo.GetObject, which
                        ' reads the reader's current row.
                        Me.Add(InsuranceLookupInfo.GetObject(edr))
                    End While
                End Using

            End Using

        End Using

        ' The flags are restored after the reader is disposed, so the finished list is read-only
        ' again.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

End Class
End Namespace
