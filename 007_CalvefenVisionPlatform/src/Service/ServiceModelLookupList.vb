' Loads service-model lookup rows from the [sv].[ServiceModel] table into a read-only list through
' the CSLA data portal. The list's fetch runs the query and calls GetObject once per reader row.
' GetObject hands the positioned reader to Child_Fetch, which copies four columns into the item's
' fields. An optional date limits the rows to those modified on or after it.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace Service
<Serializable()>
Public NotInheritable Class ServiceModelLookupInfo
    Inherits CalvefenReadOnlyBase(Of ServiceModelLookupInfo)
    Implements ILookupInfo, IWebLookupInfo

    Private _Id As Integer
    Private _code As String
    Private _description As String
    Private _active As Boolean

    Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property Code As String Implements ILookupInfo.Code, IWebLookupInfo.Code
        Get
            Return _code
        End Get
    End Property

    Public ReadOnly Property Description As String Implements ILookupInfo.Description, IWebLookupInfo.Description
        Get
            Return _description
        End Get
    End Property

    Public ReadOnly Property Active As Boolean Implements IWebLookupInfo.Active
        Get
            Return _active
        End Get
    End Property

#Region " Factory Methods "
    Private Sub New()
    End Sub
    ''' <summary>
    ''' The reader must already be on a row, because the list calls this inside its Read loop and
    ''' FetchChild passes the same reader to Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceModelLookupInfo
        Return DataPortal.FetchChild(Of ServiceModelLookupInfo)(dr)
    End Function

#End Region

#Region " Data Access "
    ''' <summary>
    ''' Columns are read by name, so the result set must include ServiceModelId, Code, Description
    ''' and IsActive.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
        With dr
            _Id = .GetInteger("ServiceModelId")
            _code = .GetString("Code")
            _description = .GetString("Description")
            _active = .GetBoolean("IsActive")
        End With
    End Sub


#End Region

End Class
<Serializable>
Public NotInheritable Class ServiceModelLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of ServiceModelLookupInfoList, ServiceModelLookupInfo)

#Region "Factory Methods"
    Private Sub New()
        ' require use of factory methods
    End Sub
#End Region

#Region "Data Access"
    Private Overloads Sub DataPortal_Fetch()
        ' An empty Date? has no value, so the other overload adds no WHERE clause and every row is
        ' returned.
        DataPortal_Fetch(New SingleCriteria(Of ServiceModelLookupInfoList, DateTime?)(New DateTime?()))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceModelLookupInfoList, Date?))
        ' The list has to be writable while Add runs, and per-row change notifications are turned
        ' off during the load.
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = $"SELECT * FROM {"[sv].[ServiceModel]"}"
                ' With a date given, the query becomes SELECT * FROM [sv].[ServiceModel] WHERE
                ' LastModifiedOn >= @LastModifiedOn, so rows modified at or after that moment are
                ' kept.
                If criteria.Value.HasValue Then
                    cmd.CommandText &= $" WHERE {"LastModifiedOn"} >= @LastModifiedOn"
                    cmd.Parameters.AddWithValue("@LastModifiedOn", criteria.Value)
                End If

                Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While dr.Read()
                        Me.Add(ServiceModelLookupInfo.GetObject(dr))
                    End While
                End Using
            End Using
        End Using

        ' Both settings are restored only after the loop, so callers receive a read-only list that
        ' raises change events again.
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
#End Region
End Class
End Namespace
