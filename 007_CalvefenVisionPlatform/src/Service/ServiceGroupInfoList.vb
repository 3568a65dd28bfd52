Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.ComponentModel

Namespace Service

    ''' <summary>
    ''' A readonly implementation that defines a collection of <see cref="ServiceGroupInfo" />
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceGroupInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceGroupInfoList, ServiceGroupInfo)

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Creates a new readonly collection of business objects, used by the various <see cref="DataPortal" /> 
        ''' Fetch methods.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()

            ' A null date adds no WHERE clause, so every group is loaded, inactive ones included.
            DataPortal_Fetch(New SingleCriteria(Of ServiceGroupInfoList, Date?)(Nothing))

        End Sub

        ''' <summary>
        ''' Creates a new readonly collection of business objects, used by the various <see cref="DataPortal" /> 
        ''' Fetch methods.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceGroupInfoList, Date?))

            ' The list must be writable while Add runs, and change events stay off so bound
            ' controls are not notified once per row. Both are switched back at the end.
            Me.IsReadOnly = False
            MyBase.RaiseListChangedEvents = False

            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0},{1},{2},{3},{4},{5},{6},{7} FROM {8} ", _
                                                    "ServiceGroupId", "Code", _
                                                    "Description", "IsActive", "SalesAccountId", _
                                                    "PurchasesAccountId", "ClosingWIPAccountId", _
                                                    "BalanceSheetWIPAccountId", "[sv].[ServiceGroup]")

                    ' The test is ">=", so a group changed exactly at the given date comes back
                    ' again on the next call with that same date. Callers merging results must
                    ' expect repeats.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Me.Add(ServiceGroupInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using

            ' Runs only after the reader is done, so callers never see a list that can still be
            ' edited.
            Me.IsReadOnly = True
            MyBase.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
