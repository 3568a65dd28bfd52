' Read-only summaries of asset types, and a list that holds them. The list runs one query against
' [fa].[AssetType], optionally limited to rows modified on or after a date. It turns each reader
' row into an AssetTypeInfo through the child data portal, which copies four columns into plain
' fields. Items are built only from an open reader positioned on a row, so they exist only as part
' of a list load.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets

    <Serializable()> _
    Public NotInheritable Class AssetTypeInfo
        Inherits CalvefenReadOnlyBase(Of AssetTypeInfo)

#Region " Business Methods "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code() As String
            Get
                Return _code
            End Get
        End Property

        Private _description As String
        Public ReadOnly Property Description() As String
            Get
                Return _description
            End Get
        End Property

        Private _active As Boolean
        Public ReadOnly Property Active() As Boolean
            Get
                Return _active
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()

        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly, such as the list fetch, can build items; the
        ''' reader must already be positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As AssetTypeInfo
            Return DataPortal.FetchChild(Of AssetTypeInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads the current row only and does not advance the reader; the list's loop owns Read.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("AssetTypeId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

    <Serializable()> _
    Public NotInheritable Class AssetTypeInfoList
        Inherits CalvefenReadOnlyListBase(Of AssetTypeInfoList, AssetTypeInfo)

#Region " Factory Methods "

        Private Sub New()
            ' Must be created using factory methods
        End Sub


#End Region

#Region " Data Access "

        'Begin Generated Code

        Private Sub DataPortal_Fetch()
            ' With no criteria the date is Nothing, so the whole table is loaded.
            DataPortal_Fetch(New Csla.SingleCriteria(Of AssetTypeInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of AssetTypeInfoList, Date?))

            ' Read-only is lifted only while Add runs. List change events are held off so
            ' consumers get no notification per row during the load.
            Me.IsReadOnly = False

            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT *
                              FROM {0}", "[fa].[AssetType]")
                    ' With a date, only rows whose LastModifiedOn is at or after it are returned.
                    ' For example, a date one hour in the past returns just the rows saved since
                    ' then.
                    If criteria.Value.HasValue Then
                        command.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If
                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Me.Add(AssetTypeInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True

            Me.RaiseListChangedEvents = True

        End Sub

        'End Generated Code

#End Region

    End Class

End Namespace
