' Loads the read-only list of MeterInfo summaries from the stored procedure [sv].[getMeterInfo]
' and exposes a cache repository named "Meter" through CacheProperities. The parameterless fetch
' delegates to the date-criteria fetch with no value, which calls the procedure without
' @LastRetrievalDate. When a date is supplied, it is passed through as that parameter. Each row
' the procedure returns becomes one MeterInfo via MeterInfo.GetObject.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations.Service

Namespace Service

    ''' <summary>
    ''' List object for Meters
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class MeterInfoList
        Inherits CalvefenReadOnlyListBase(Of MeterInfoList, MeterInfo)

#Region " Properties "

        ''' <summary>
        ''' Created once per list instance with the name "Meter" and Nothing as its second argument,
        ''' and returned by the CacheProperities override.
        ''' </summary>
        Private _CacheProperties As Core.Cache.CacheRepository = New Core.Cache.CacheRepository("Meter", Nothing)
        Friend Overrides ReadOnly Property CacheProperities() As Core.Cache.CacheRepository
            Get
                Return Me._CacheProperties
            End Get
        End Property

#End Region

#Region " Constructors / Factory Methods "
        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads the list with ALL Meters
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            ' Passing a Nothing Date? makes criteria.Value.HasValue False in the overload below,
            ' so no retrieval date is sent.
            DataPortal_Fetch(New SingleCriteria(Of MeterInfoList, Date?)(Nothing))
        End Sub

        ''' <summary>
        ''' Loads the list with new records from the skeleton cache
        ''' </summary>
        ''' <param name="criteria">Reported Header cache date</param>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of MeterInfoList, Date?))
            ' The list is unlocked so that Add works during the load, and change events are muted
            ' so that loading does not raise one notification per row. Both are restored after the
            ' reader loop.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cmg = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cmg.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getMeterInfo]"
                    ' Uses the extended default timeout rather than the command's own default,
                    ' since this call returns every meter when no date is given.
                    cmd.CommandTimeout = Core.Data.Database.DefaultExtendedCommandTimeOut
                    ' The parameter is added only when a date is present. Without it, the
                    ' procedure receives no @LastRetrievalDate at all.
                    If criteria.Value.HasValue Then cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value.Value)

                    Using sdr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While sdr.Read
                            Me.Add(MeterInfo.GetObject(sdr))
                        End While
                    End Using
                End Using
            End Using


            ' The list is relocked and events are re-enabled only after every row has been added,
            ' so consumers see the finished list rather than a partial one.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
