' Builds a read-only list of ContractInfo items from the rows returned by the
' [cm].[getContractInfo] stored procedure. The parameterless fetch forwards a null date, so no
' @LastRetrievalDate parameter is sent. When a date is given, it is passed to the procedure under
' that name. Each row is handed to ContractInfo.GetObject while the reader sits on it.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common


    ''' <summary>
    ''' Generic Read Only List Object that provides Read Only access to a collection of Contract entities.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ContractInfoList
        Inherits CalvefenReadOnlyListBase(Of ContractInfoList, ContractInfo)

#Region "Cache Configuration"

        Friend Overrides ReadOnly Property CacheProperities As Core.Cache.CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property
        ''' <summary>
        ''' A per-instance repository, returned to the base list class through CacheProperities.
        ''' </summary>
        Private _CacheProperties As New Core.Cache.CacheRepository("Contract", New List(Of String) From {"Priority"})

#End Region

#Region "Constructors"

        Private Sub New()


        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Retrieve all <see cref="ContractInfo">contracts</see> from the [cm].[Contract]
        ''' table. All records are retrieved and there filtering takes place on the client.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of ContractInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of ContractInfoList, Date?))
            ' The list must be writable while rows are added, and list-changed events are switched
            ' off so no per-item notifications fire during the load. Both settings are restored
            ' after the reader is closed.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using ctx = ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cm = ctx.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[cm].[getContractInfo]"
                    cm.CommandTimeout = Database.DefaultExtendedCommandTimeOut

                    ' With a null criteria value, the parameter is left out entirely rather than
                    ' sent as DBNull.
                    If criteria.Value IsNot Nothing Then
                        cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        ' Each Read moves to the next row, and ContractInfo loads itself from that
                        ' current row of the same reader.
                        While dr.Read()
                            Me.Add(ContractInfo.GetObject(dr))

                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
