' Lightweight asset type entries for lookups, exposed through ILookupInfo and IWebLookupInfo, and
' the list that loads them. The list fetch runs the same optional-date query as AssetTypeInfoList
' and builds each entry from the current reader row through the child data portal. Id, Code and
' Description serve both interfaces, while Active is mapped only to IWebLookupInfo.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets

    <Serializable()> _
    Public NotInheritable Class AssetTypeLookupInfo
        Inherits CalvefenReadOnlyBase(Of AssetTypeLookupInfo)
        Implements ILookupInfo
        Implements IWebLookupInfo

#Region " Business Methods "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer Implements IWebLookupInfo.Id, ILookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code() As String Implements IWebLookupInfo.Code, ILookupInfo.Code
            Get
                Return _code
            End Get
        End Property

        Private _description As String
        Public ReadOnly Property Description() As String Implements IWebLookupInfo.Description, ILookupInfo.Description
            Get
                Return _description
            End Get
        End Property

        Private _active As Boolean
        ''' <summary>
        ''' Only IWebLookupInfo exposes the active flag. The query has no IsActive filter, so
        ''' inactive rows still appear in the list, and ILookupInfo callers cannot tell them apart.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
            Get
                Return _active
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()

        End Sub

        ''' <summary>
        ''' Called once per row by the list fetch; the reader has to be positioned on a row already.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As AssetTypeLookupInfo
            Return DataPortal.FetchChild(Of AssetTypeLookupInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Copies the four columns from the current row without moving the reader.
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
    Public NotInheritable Class AssetTypeLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of AssetTypeLookupInfoList, AssetTypeLookupInfo)

#Region " Factory Methods "

        Private Sub New()
            ' Must be created using factory methods
        End Sub


#End Region

#Region " Data Access "

        'Begin Generated Code

        Private Sub DataPortal_Fetch()
            ' Nothing as the date means no WHERE clause, so every asset type is loaded.
            DataPortal_Fetch(New Csla.SingleCriteria(Of AssetTypeLookupInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of AssetTypeLookupInfoList, Date?))

            ' The list is opened for Add only during the load, and list change events are
            ' suspended until all rows are in; both are restored at the end.
            Me.IsReadOnly = False

            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * 
                              FROM {0}", "[fa].[AssetType]")
                    ' A date limits the result to rows with LastModifiedOn at or after it, so a
                    ' later call can pick up only the records changed since an earlier load.
                    If criteria.Value.HasValue Then
                        command.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If
                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Me.Add(AssetTypeLookupInfo.GetObject(dr))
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
