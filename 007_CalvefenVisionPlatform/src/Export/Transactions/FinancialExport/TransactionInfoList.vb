' Loads every financial-export transaction row for a date range into a read-only list. GetList
' wraps the two dates in a private criteria object and passes it to the data portal, which calls
' DataPortal_Fetch. That method runs a stored procedure on the platform connection and turns each
' returned row into a TransactionInfo child. The list is unlocked and its change notifications
' muted while rows are added, then both are switched back on.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Export.Transactions.FinancialExport

    <Serializable()> _
    Public Class TransactionInfoList
        Inherits CalvefenReadOnlyListBase(Of TransactionInfoList, TransactionInfo)

#Region " Factory methods "

        Private Sub New()

        End Sub

        Friend Shared Function GetList(ByVal StartDate As Date, ByVal Endate As DateTime) As TransactionInfoList

            ' The Endate argument becomes the criteria's EndDate.
            Return DataPortal.Fetch(Of TransactionInfoList)(New Transactioncriteria(StartDate, Endate))

        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As Transactioncriteria)

            ' Add is refused while the list is read-only, so it is unlocked for loading. Muting
            ' ListChanged avoids raising one event for each row added.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' The nested Using blocks dispose the reader, then the command, then the connection
            ' context, whether the loop ends normally or throws.
            Using Context = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cm = Context.Connection.CreateCommand

                    With cm
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[trn].[getTransactionFinancialExport]"
                        ' The dates are passed as given. Whether the range includes its end points
                        ' is decided inside the stored procedure.
                        .Parameters.AddWithValue("@StartDate", criteria.StartDate)
                        .Parameters.AddWithValue("@EndDate", criteria.EndDate)

                        Using edr As New ExtendedSafeDataReader(.ExecuteReader)

                            ' Read moves the reader to the next row before GetObject copies it,
                            ' and the loop stops when no rows remain.
                            While edr.Read()
                                Me.Add(TransactionInfo.GetObject(edr))
                            End While

                        End Using

                    End With

                End Using

            End Using

            ' Once every row is in, the list is locked again and notifications resume.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#Region " Criteria "

        ''' <summary>
        ''' Serializable so the data portal can carry the criteria to wherever the fetch runs.
        ''' </summary>
        <Serializable()> _
        Private Class Transactioncriteria

            Public ReadOnly Property StartDate() As Date
                Get
                    Return _StartDate
                End Get
            End Property
            Private _StartDate As Date

            Public ReadOnly Property EndDate() As Date
                Get
                    Return _EndDate
                End Get
            End Property
            Private _EndDate As Date

            Public Sub New(ByVal StartDate As Date, ByVal EndDate As Date)

                _StartDate = StartDate
                _EndDate = EndDate

            End Sub

        End Class

#End Region

    End Class

End Namespace
