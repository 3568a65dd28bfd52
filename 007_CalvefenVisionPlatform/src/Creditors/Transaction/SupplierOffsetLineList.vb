' Gathers the offset lines of one supplier journal line and manages them as a CSLA child list.
' Child_Fetch loads the offsets for a journal line and supplier from a stored procedure.
' Child_Update passes each offset to the data portal for saving.
' RefreshTransactionOutstandingDetails sends every offset's transaction id to a nested command,
' which reads current outstanding and unrealised gain and loss values and pushes them back onto
' the matching lines. RemoveUnmodifiedOffsets drops offsets the user neither changed nor marked
' for processing.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Transaction

    <Serializable()> _
    Public NotInheritable Class SupplierOffsetLineList

        Inherits CalvefenBusinessListBase(Of SupplierOffsetLineList, SupplierOffsetLine)

        Friend Sub RefreshTransactionOutstandingDetails()

            ' Transaction ids go in as strings and are later joined with commas, so lines for 12
            ' and 15 send "12,15"; Execute returns a command instance carrying the results, hence
            ' the reassignment.
            Dim refresh As New RefreshTransactionOutstandingDetailsCommand((From obj In Me Select transactionId = obj.TransactionId.ToString).ToList)
            refresh = DataPortal.Execute(refresh)
            For Each Line As SupplierOffsetLine In Me
                ' Each line takes the first result with its transaction id; if the query returned
                ' none for it, details is Nothing and that is what the line receives.
                Dim details As TransactionOffsetRefreshDetailInfo = refresh.RefreshList.FirstOrDefault(Function(obj) obj.TransactionId = Line.TransactionId)
                Line.RefreshTransactionOutstandingDetails(details)
            Next

        End Sub

#Region " Factory Methods "

        Private Sub New()
            'Prevent Direct Creation
        End Sub

        Friend Shared Function NewList() As SupplierOffsetLineList
            Return DataPortal.CreateChild(Of SupplierOffsetLineList)()
        End Function

        Friend Shared Function GetList(ByVal Id As Int32, PartyId As Int32) As SupplierOffsetLineList
            Return DataPortal.FetchChild(Of SupplierOffsetLineList)(Id, PartyId)
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Fetch(ByVal Id As Int32, PartyId As Int32)

            ' List-changed events stay off while loading and are restored in Finally, even if the
            ' read fails.
            Me.RaiseListChangedEvents = False

            Try

                Using mgr As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[cr].[getSupplierJournalLineOffsets]"

                        cmd.Parameters.AddWithValue("@SupplierJournalLineId", Id)
                        cmd.Parameters.AddWithValue("@SupplierId", PartyId)

                        Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                            With edr
                                Do While .Read
                                    ' PartyId is passed to each offset so it can look up the
                                    ' supplier's currency.
                                    Me.Add(SupplierOffsetLine.GetObject(edr, PartyId))
                                Loop
                            End With
                        End Using

                    End Using
                End Using

            Finally
                Me.RaiseListChangedEvents = True
            End Try
        End Sub

        ' Update offsets as a child 
        Public Overloads Sub Child_Update(ByVal journal As SupplierJournal, ByVal line As SupplierJournalLine)
            ' Bypass property change events
            Me.RaiseListChangedEvents = False

            Try
                For Each item As SupplierOffsetLine In Me
                    ' The data portal decides from each item's new and dirty state whether to call
                    ' Child_Insert or Child_Update, and both receive the journal line as parent.
                    DataPortal.UpdateChild(item, line)
                Next

            Finally
                ' Reset the enabled binding event
                Me.RaiseListChangedEvents = True
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' True when any offset is marked to be processed with the journal line.
        ''' </summary>
        Friend Function OffsetsMarkedForProcess() As Boolean
            ' False for an empty list.
            Return Me.Any(Function(obj) obj.Process)
        End Function

        Friend Sub RemoveUnmodifiedOffsets()

            Me.RaiseListChangedEvents = False
            ' Matching items are copied to a list before removal so the collection is not changed
            ' while being enumerated; only offsets both clean and not marked Process go. Clearing
            ' DeletedList afterwards means these removals never turn into deletes when the list is
            ' saved.
            Try
                'Removes unmodifed items
                Items.Cast(Of SupplierOffsetLine)().Where(Function(obj) Not obj.IsDirty AndAlso Not obj.Process).ToList.ForEach(Sub(o) Me.Remove(o))

                'Remove the deleted items as they are either posted, or were never saved
                DeletedList.Clear()

            Finally
                Me.RaiseListChangedEvents = True
            End Try

        End Sub

        ''' <summary>
        ''' Serializable so the data portal can run it where the database is reachable and return it
        ''' with RefreshList filled.
        ''' </summary>
        <Serializable()>
        Private Class RefreshTransactionOutstandingDetailsCommand
            Inherits CommandBase

            Private IdList As List(Of String)
            ''' <summary>
            ''' Filled only by DataPortal_Execute and empty until then.
            ''' </summary>
            Private ReadOnly _refreshList As New List(Of TransactionOffsetRefreshDetailInfo)

            Public ReadOnly Property RefreshList As List(Of TransactionOffsetRefreshDetailInfo)
                Get
                    Return _refreshList
                End Get
            End Property

            Sub New(ByVal TransactionIdList As List(Of String))
                IdList = TransactionIdList
            End Sub

            Protected Overrides Sub DataPortal_Execute()


                Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    Using cmd = mgr.Connection.CreateCommand
                        cmd.CommandType = CommandType.Text
                        ' Reads whole rows from trn.PostCR for the requested ids, of which only
                        ' UnRealisedGain, UnRealisedLoss, ForeignOutstanding and TransactionId are
                        ' used.
                        cmd.CommandText = "SELECT * FROM [trn].[PostCR] WHERE TransactionId IN (SELECT ParamValue FROM @Ids)"
                        ' The comma-joined ids travel as one table-valued parameter of type
                        ' [core].[IntParam], whose ParamValue column the query filters on.
                        cmd.Parameters.AddTableParameter("@Ids", String.Join(",", IdList.ToArray)).TypeName = "[core].[IntParam]"


                        Using reader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                            With reader

                                Do While .Read
                                    ' One refresh entry per returned row, so an id with no row in
                                    ' PostCR gets no entry.
                                    _refreshList.Add(New TransactionOffsetRefreshDetailInfo(.GetDecimal("UnRealisedGain"), _
                                                                                            .GetDecimal("UnRealisedLoss"), _
                                                                                            .GetDecimal("ForeignOutstanding"), _
                                                                                            .GetInteger("TransactionId")))
                                Loop
                            End With

                        End Using
                    End Using

                End Using

            End Sub

        End Class

    End Class

End Namespace
