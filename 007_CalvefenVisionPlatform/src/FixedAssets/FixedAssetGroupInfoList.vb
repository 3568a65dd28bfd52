' Builds a read-only list of FixedAssetGroupInfo from [fa].[FixedAssetGroup], one item per row. A
' nullable date criterion chooses between all groups and only those whose LastModifiedOn is at or
' after that date. The list is unlocked and its change notifications are suppressed while rows are
' added, then both are restored.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Csla.Rules
Imports Csla.Rules.CommonRules
Imports Calvefen.Vision.Platform.Core.Controls
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core.Resources
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.FixedAssets
Imports Calvefen.Vision.Platform.Core

Namespace FixedAssets

<Serializable()> _
Public NotInheritable Class FixedAssetGroupInfoList : Inherits CalvefenReadOnlyListBase(Of FixedAssetGroupInfoList, FixedAssetGroupInfo)

#Region " Business Properties and Methods "

#End Region

#Region " Factory Methods "

    Private Sub New()
    End Sub

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Passing Nothing leaves criteria.Value without a value, so no WHERE clause is added and every
    ''' row is read.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of FixedAssetGroupInfoList, Date?)(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of FixedAssetGroupInfoList, Date?))

        ' A CSLA read-only list rejects Add while IsReadOnly is True, so the lock is lifted for
        ' the load. Turning off ListChanged avoids one event per added row.
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlCommand = Ctx.Connection.CreateCommand

                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format( _
                                    "SELECT *" & vbNewLine & _
                                    "                              FROM {0}", _
                                    "[fa].[FixedAssetGroup]")

                ' With a date supplied, the query ends in "WHERE LastModifiedOn >=
                ' @LastRetrievalDate". Because of >=, a row changed exactly at that date is
                ' included.
                If criteria.Value.HasValue Then

                    cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                End If

                Using drMain As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With drMain
                        ' Each pass hands the same reader, positioned on the current row, to the
                        ' child factory, which copies its columns before the next Read moves on.
                        While .Read
                            Me.Add( _
                                FixedAssetGroupInfo.GetObject(drMain) _
                                )
                        End While
                    End With
                End Using
            End Using
        End Using

        ' Locks the list again and turns notifications back on once all rows are added.
        IsReadOnly = True
        RaiseListChangedEvents = True

    End Sub

#End Region


End Class

End Namespace
