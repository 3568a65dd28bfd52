' Loads every account type, along with its base type's profit-and-loss flag, into a read-only list
' and caches it in a shared field. GetList fetches through the data portal on the first call and
' returns that same instance on every later call, so the database is queried once per process.
' DataPortal_Fetch unlocks the list, adds one AccountTypeLookupInfo per row, then relocks it.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger


    <Serializable()>
    Public NotInheritable Class AccountTypeLookupInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of AccountTypeLookupInfoList, AccountTypeLookupInfo)


#Region "Static Instance"

        ''' <summary>
        ''' Shared by all callers and empty until the first GetList.
        ''' </summary>
        Private Shared _instance As AccountTypeLookupInfoList = Nothing


#End Region

#Region " Retrieval "

        ''' <summary>
        ''' Later calls return the cached list, so its contents reflect the tables as they were at
        ''' the first call.
        ''' </summary>
        Public Shared Function GetList() As AccountTypeLookupInfoList
            If _instance Is Nothing Then
                _instance = DataPortal.Fetch(Of AccountTypeLookupInfoList)()
            End If

            Return _instance

        End Function

        Private Sub New()
        End Sub

#End Region

#Region " Data Access  "

        Private Sub DataPortal_Fetch()
            ' Add needs a writable list. Change events are turned off so loading the rows raises
            ' no ListChanged notifications.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using cm = GetCompanyManager(ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = System.Data.CommandType.Text
                    ' There is no WHERE clause, so inactive account types are included. The INNER
                    ' JOIN leaves out account types whose BaseAccountTypeId has no match in
                    ' BaseAccountType.
                    cmd.CommandText = _
                      String.Format("SELECT {0}.{2}, {0}.{3}, {0}.{4}, {1}.{5}  " + _
                      " FROM {0} " + _
                      " INNER JOIN {1}    " + _
                      " ON {0}.{6} = {1}.{7}", _
                      "[gl].[AccountType]", _
                      "[gl].[BaseAccountType]", _
                      "AccountTypeId", _
                      "Name", _
                      "IsActive", _
                      "IsProfitAndLoss", _
                      "BaseAccountTypeId", _
                      "BaseAccountTypeId")

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(AccountTypeLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Locks the list again and turns change events back on once every row has been added.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
