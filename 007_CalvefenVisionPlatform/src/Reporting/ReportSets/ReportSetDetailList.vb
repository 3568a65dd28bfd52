' Holds the ordered report entries of one report set as a child list, loaded through the data
' portal and reordered in place. GetList calls the data portal, which runs Child_Fetch to fill the
' list from the database in stored sort order. MoveUp and MoveDown swap an item with its
' neighbour. They mark both swapped items dirty so the new positions get saved. List-change events
' are suppressed during loading and moves, then restored.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports Csla

Namespace Reporting.ReportSets

    <Serializable()> _
    Public Class ReportSetDetailList
        Inherits CalvefenBusinessListBase(Of ReportSetDetailList, ReportSetDetail)

#Region " Method: MoveUp "

        ''' <summary>
        ''' Returns the item's new index, or the unchanged index when no move is possible. For
        ''' example, MoveUp(2) in a four-item list clones item 2, removes it and reinserts the clone
        ''' at 1. The item formerly at 1 shifts to 2, and the method returns 1.
        ''' </summary>
        Public Function MoveUp(ByVal index As Integer) As Integer

            If Me.Count = 0 Then
                Return index
            End If

            ' Index 0 cannot move higher, and anything past the last item is out of range.
            If Not index.Between(1, (Me.Count - 1)) Then
                Return index
            End If

            Try

                Me.RaiseListChangedEvents = False
                Dim detailItem As ReportSetDetail = Me.Items(index).Clone

                ' need to make the object dirty in case the
                '   sort order is zero 
                detailItem.MarkAsDirty()

                ' removes the current item
                Me.RemoveAt(index)
                ' RemoveAt records the removed child as deleted, so the most recent deleted entry
                ' is dropped to keep the move from being saved as a delete.
                Me.DeletedList.Remove(Me.DeletedList.Last)

                ' inserts to the upper
                Me.InsertItem(index - 1, detailItem)
                ' After the insert, this position holds the neighbour that was pushed down, so it
                ' is marked dirty too.
                Me.Items(index).MarkAsDirty()

            Finally
                ' Runs even if the move fails, so the list never stays silent. One ItemMoved event
                ' reports the new position.
                Me.RaiseListChangedEvents = True
                Me.OnListChanged(New ListChangedEventArgs(ListChangedType.ItemMoved, index - 1))
            End Try

            Return index - 1

        End Function

#End Region

#Region " Method: MoveDown "

        Public Function MoveDown(ByVal index As Integer) As Integer

            If Me.Count = 0 Then
                Return index
            End If

            ' The last item cannot move lower, so valid indexes run from 0 to Count-2.
            If Not index.Between(0, (Me.Count - 2)) Then
                Return index
            End If

            Try

                Me.RaiseListChangedEvents = False
                Dim detailItem As ReportSetDetail = Me.Items(index).Clone

                ' need to make the object dirty in case the
                '   sort order is zero 
                detailItem.MarkAsDirty()

                ' removes the current item
                Me.RemoveAt(index)
                ' Same as in MoveUp: undoes the deletion recorded by RemoveAt.
                Me.DeletedList.Remove(Me.DeletedList.Last)

                ' inserts to the lower
                Me.InsertItem(index + 1, detailItem)
                ' Removing the item shifted the lower neighbour up into this index, and the clone
                ' now sits after it, so the neighbour is marked dirty.
                Me.Items(index).MarkAsDirty()

            Finally
                Me.RaiseListChangedEvents = True
                Me.OnListChanged(New ListChangedEventArgs(ListChangedType.ItemMoved, index + 1))

            End Try

            Return index + 1

        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private so instances are created only through the data portal factory.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Method: AddRange "

        Public Sub AddRange(ByVal reportInfoList As IEnumerable(Of IReportInfo))

            For Each reportInfo As IReportInfo In reportInfoList
                ' Each report info is wrapped in a new detail object before it is added.
                Me.Add(ReportSetDetail.GetObject(reportInfo))
            Next

        End Sub

#End Region

#Region " Method: AddDetail "

        Public Sub AddDetail(ByVal detail As ReportSetDetail)
            ' Adds a detail built from the given one rather than the passed instance itself.
            Me.Add(ReportSetDetail.GetObject(detail))
        End Sub

#End Region

#Region " Factory Methods "

        Public Shared Function GetList(ByVal reportSetId As Integer) As ReportSetDetailList

            ' The data portal creates the list and invokes Child_Fetch with this id.
            Return DataPortal.FetchChild(Of ReportSetDetailList)(reportSetId)

        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal reportSetId As Integer)
            ' Suppresses a change event for every row added during loading.
            Me.RaiseListChangedEvents = False
            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command As SqlCommand = manager.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    ' Ordering by SortOrder makes list position match the stored order that the
                    ' move methods rearrange.
                    command.CommandText = String.Format(
                                                        "SELECT {0}, {1}, {2}, {3}, {4}, {5} " & _
                                                            "FROM {6} " & _
                                                            "WHERE {7} = @ReportSetID " & _
                                                            "ORDER BY {8} ASC", _
                                                            "ReportSetDetailId", _
                                                            "Name", _
                                                            "Module", _
                                                            "ReportFullName", _
                                                            "Parameters", _
                                                            "IsActive", _
                                                            "[rpt].[ReportSetDetail]", _
                                                            "ReportSetId", _
                                                            "SortOrder")


                    ' The report set id is passed as a SQL parameter rather than placed into the
                    ' query text.
                    command.Parameters.AddWithValue("@ReportSetID", reportSetId)

                    Using datareader As New ExtendedSafeDataReader(command.ExecuteReader)
                        While datareader.Read
                            Me.Add(ReportSetDetail.GetObject(datareader))
                        End While
                    End Using

                End Using

            End Using
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
