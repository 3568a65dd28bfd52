' Loads every row of the account type table into a list of AccountTypeLookupInfo items and keeps
' that list in a shared field. The query therefore runs once per application domain, and later
' callers receive the same list. DataPortal_Fetch opens a platform connection, reads each row and
' builds one item per row through AccountTypeLookupInfo.GetObject.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.GeneralLedger

    <Serializable()>
    Public NotInheritable Class AccountTypeLookupInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of AccountTypeLookupInfoList, AccountTypeLookupInfo)

        ''' <summary>
        ''' Filled on the first GetList call and never cleared here, so rows added to the table
        ''' later stay out of the list for the life of the application domain.
        ''' </summary>
        Private Shared _instance As AccountTypeLookupInfoList = Nothing

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        Public Shared Function GetList() As AccountTypeLookupInfoList
            If _instance Is Nothing Then
                _instance = DataPortal.Fetch(Of AccountTypeLookupInfoList)()
            End If
            Return _instance
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            ' The list is unlocked so Add can append items during loading; it is set back to
            ' read-only once the reader is finished.
            IsReadOnly = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    ' There is no WHERE clause, so inactive account types are loaded too, each
                    ' carrying its IsActive flag.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2} " &
                                                    "FROM {3}",
                                                    "AccountTypeId",
                                                    "Name",
                                                    "IsActive",
                                                    "[gl].[AccountType]")
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Add(AccountTypeLookupInfo.GetObject(dr))
                        Loop
                    End Using

                End Using
            End Using
            IsReadOnly = True

        End Sub

#End Region

    End Class
End Namespace
