' Read-only list of InsuranceInfo loaded from the [fa].[getInsuranceInfo] stored procedure. The
' parameterless fetch forwards an empty date criterion, so both entry points share one loading
' routine. When a date is present it is sent as @LastRetrievalDate. While rows are added the list
' is unlocked and its change events are muted, and it is locked again afterwards.
Imports System.Collections.Generic
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security

Namespace FixedAssets
''' -----------------------------------------------------------------------------
''' Project	 : Platform
''' Class	 : InsuranceInfoList
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' A read-only list of <see cref="InsuranceInfo" /> objects.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
<Serializable()>
Public NotInheritable Class InsuranceInfoList
    Inherits CalvefenReadOnlyListBase(Of InsuranceInfoList, InsuranceInfo)

#Region " Business Methods "

    ''' <summary>
    ''' Cache settings keyed "Insurance" with the names "InsuranceType" and "Supplier", handed to
    ''' the base class through CacheProperities.
    ''' </summary>
    Dim _CacheProperties As New CacheRepository("Insurance", New List(Of String) From {"InsuranceType", "Supplier"})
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
    ''' Loads the <see cref="InsuranceInfoList"/> collection.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub DataPortal_Fetch()

        ' A Nothing Date? has no value, so the procedure is called without @LastRetrievalDate.
        DataPortal_Fetch(New SingleCriteria(Of InsuranceInfoList, Date?)(Nothing))

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads the <see cref="InsuranceInfoList"/> collection.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of InsuranceInfoList, Date?))

        ' IsReadOnly must be False for Add to succeed. Suppressing ListChanged avoids raising one
        ' notification per row during the load.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using coreManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlClient.SqlCommand = coreManager.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[fa].[getInsuranceInfo]"
                ' Uses the shared extended timeout instead of the command's default.
                cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut

                If (criteria.Value.HasValue) Then
                    ' The parameter is added only when a date is given; otherwise the call omits
                    ' it entirely.
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using edr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader())
                    While edr.Read
                        Me.Add(InsuranceInfo.GetObject(edr))
                    End While
                End Using

            End Using

        End Using

        ' Both flags are restored only after the reader is closed, which leaves the finished list
        ' read-only with notifications back on.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

End Class
End Namespace
