' Loads every sales order header for one customer within a date range into a read-only list.
' GetList builds criteria and calls the CSLA data portal. Its DataPortal_Fetch runs a stored
' procedure on the platform connection and turns each returned row into a SalesOrderHeaderInfo
' tagged as a sales order.
Imports Csla

Namespace Debtors.Enquiry

    ''' <summary>
    ''' The List Object that is used to populate the order Header objects
    ''' </summary>
    <Serializable()>
    Public Class SalesOrderHeaderInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of SalesOrderHeaderInfoList, SalesOrderHeaderInfo)

#Region " Constructor /Factory methods "

        Private Sub New()
            ' require use of factory methods
        End Sub
        Friend Shared Function GetList(ByVal CustomerId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As SalesOrderHeaderInfoList

            ' The criteria constructor takes the dates before the customer id, which is the
            ' reverse of GetList's own parameter order.
            Dim criteria As New CustomerTransactionViewCriteria(StartDate, EndDate, CustomerId)
            Return DataPortal.Fetch(Of SalesOrderHeaderInfoList)(criteria)

        End Function


#End Region

#Region " Data Access Methods "

#Region " Stored Procedure "

        ''' <summary>
        ''' Read-only is lifted and list-changed events are suppressed only while loading; both are
        ''' reset afterwards, so callers receive a locked list.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As CustomerTransactionViewCriteria)
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmdProc = ctx.Connection.CreateCommand()
                    cmdProc.CommandType = CommandType.StoredProcedure
                    cmdProc.CommandText = "[dr].[getCustomerOrderHistoryHeader]"

                    With cmdProc
                        .Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                        .Parameters.AddWithValue("@StartDate", criteria.StartDate)
                        .Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    End With

                    ' The reader, command and connection context are each disposed by their Using
                    ' blocks once all rows are read.
                    Using edr As New Core.Data.ExtendedSafeDataReader(cmdProc.ExecuteReader)
                        While edr.Read
                            ' Each row becomes a header tagged TransactionType.SalesOrder, because
                            ' the row itself does not carry its type.
                            Me.Add(SalesTransactionHeaderInfo(Of SalesOrderHeaderInfo).GetObject(edr, Core.Enumerations.TransactionType.SalesOrder))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub


#End Region

#End Region

    End Class

End Namespace
