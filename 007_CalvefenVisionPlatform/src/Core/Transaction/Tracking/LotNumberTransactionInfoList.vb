' Holds the lot numbers assigned to one tracked transaction line, as a bindable business list of
' LotNumberTransactionInfo items. The shared GetList overloads send a request through the CSLA
' data portal to the matching Child_Fetch overload, which builds the items from an imported
' DataTable, from the database, from a NewLotNumbers request or from lot ids. Each fetch, and the
' bulk edits AddRange and RemoveItems, turns list-changed notifications off while working and back
' on afterwards, so bound controls get at most one notification. AddRange and RemoveItems re-run
' every item's rules afterwards.
Option Strict On
Option Explicit On

Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports System.Linq

Namespace Core.Transaction.Tracking

    ''' <summary>
    ''' Serializable so the list can be sent through the data portal. Items are always added through
    ''' the factory methods, because the constructor is private.
    ''' </summary>
    <Serializable()>
    Public Class LotNumberTransactionInfoList

        Inherits CalvefenBusinessListBase(Of LotNumberTransactionInfoList, LotNumberTransactionInfo)

#Region " Properties "

        ''' <summary>
        ''' Gives Nothing when the list has no parent or its parent is not a
        ''' TransactionLineTracking.
        ''' </summary>
        Friend ReadOnly Property RootParent As TransactionLineTracking
            Get
                Return TryCast(Me.Parent, TransactionLineTracking)
            End Get
        End Property

        ''' <summary>
        ''' Adds up the Quantity of only those items whose IsValid is true. An empty list, or one
        ''' with no valid items, gives 0 because Sum over no values returns 0.
        ''' </summary>
        Public ReadOnly Property ValidCount As Decimal
            Get
                Return (From l As LotNumberTransactionInfo In Me Where l.IsValid Select l.Quantity).Sum
            End Get
        End Property

#End Region

#Region " Overrides "

        ''' <summary>
        ''' Runs the item's rules right after adding it, so a blank row added by a grid shows its
        ''' broken rules at once and not only when it is edited.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim item As LotNumberTransactionInfo = LotNumberTransactionInfo.NewObject()
            Me.Add(item)
            item.CheckRules()
            Return item
        End Function

        ''' <summary>
        ''' Merges another list into this one. An incoming item with a positive SourceId is skipped
        ''' when an item with that SourceId is already present. Any nonzero SourceId also takes a
        ''' matching item out of DeletedList, so adding a lot back cancels its pending deletion.
        ''' Items with a zero or negative SourceId are always added.
        ''' </summary>
        Public Sub AddRange(range As LotNumberTransactionInfoList)
            Me.RaiseListChangedEvents = False
            For Each lot In range
                If Not (lot.SourceId > 0 AndAlso Me.Any(Function(o) o.SourceId = lot.SourceId)) Then Me.Add(lot)
                If lot.SourceId <> 0 Then
                    Dim deletedItem As LotNumberTransactionInfo = Me.DeletedList.FirstOrDefault(Function(o) o.SourceId = lot.SourceId)
                    If Not deletedItem Is Nothing Then Me.DeletedList.Remove(deletedItem)
                End If
            Next

            ' ToList iterates over a snapshot, so rule checks that change items cannot break the
            ' enumeration. Every item is checked, not only the new ones, because rules may depend
            ' on the list as a whole.
            Me.ToList.ForEach(Sub(l)
                                  l.CheckRules()
                              End Sub)

            Me.RaiseListChangedEvents = True
            ' One ItemAdded event at index 0 stands in for all the adds made while events were
            ' off, which tells bound views to refresh. Nothing is raised if the list ends up
            ' empty.
            If Me.Count > 0 Then Me.OnListChanged(New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemAdded, 0))
        End Sub

        ''' <summary>
        ''' Clears without one notification per removed item. Events are set back to True afterwards
        ''' even if they were off before the call.
        ''' </summary>
        Protected Overrides Sub ClearItems()
            Me.RaiseListChangedEvents = False
            MyBase.ClearItems()
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

        ''' <summary>
        ''' Removes every item whose Id is in idList. The loop runs over a ToList copy because
        ''' Remove changes the list while it is being enumerated. Ids that match no item are
        ''' ignored.
        ''' </summary>
        Public Sub RemoveItems(ByVal idList As List(Of Integer))
            Me.RaiseListChangedEvents = False
            Me.ToList.ForEach(
                Sub(l As LotNumberTransactionInfo)
                    If idList.Contains(l.Id) Then
                        Me.Remove(l)
                    End If
                End Sub)

            ' Rules are re-checked on the remaining items, since rules may depend on the list as a
            ' whole.
            Me.ToList.ForEach(
                Sub(l As LotNumberTransactionInfo)
                    l.CheckRules()
                End Sub)

            Me.RaiseListChangedEvents = True
            ' Raised even when no item was removed, so bound views always refresh once.
            Me.OnListChanged(New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemDeleted, 0))
        End Sub

        ''' <summary>
        ''' LotNumber and Quantity are required and UseByDate is optional. The return value tells
        ''' the caller whether UseByDate can be read. For example, if both required columns are
        ''' missing, missingColumns becomes "LotNumber,Quantity," and the message shows
        ''' "LotNumber,Quantity" after the trailing comma is trimmed.
        ''' </summary>
        Private Function ValidateDataTable(ByVal LotNumbers As DataTable) As Boolean
            Dim columns As System.Data.DataColumnCollection = LotNumbers.Columns
            Dim missingColumns As String = ""
            If Not columns.Contains("LotNumber") Then missingColumns = "LotNumber,"
            If Not columns.Contains("Quantity") Then missingColumns = System.String.Format("{0}Quantity,", missingColumns)

            If System.String.IsNullOrWhiteSpace(missingColumns) Then
                Return columns.Contains("UseByDate")
            Else
                Throw New System.Exception(System.String.Format("Error in import file. The following column(s) could not be found : {0}", missingColumns.Substring(0, missingColumns.Length - 1)))
            End If

        End Function

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances come only from the data portal through GetList.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        Public Shared Function GetList(ByVal LotNumbers As DataTable) As LotNumberTransactionInfoList
            Return Csla.DataPortal.FetchChild(Of LotNumberTransactionInfoList)(LotNumbers)
        End Function

        Friend Shared Function GetList(ByVal transactionLine As ITrackingTransactionLine,
                            ByVal trackingType As Core.Tracking.TrackingCommon.TrackingType) As LotNumberTransactionInfoList
            Return Csla.DataPortal.FetchChild(Of LotNumberTransactionInfoList)(transactionLine, trackingType)
        End Function

        Public Shared Function GetList(ByVal newLotNumbers As Core.Tracking.NewLotNumbers) As LotNumberTransactionInfoList
            Return Csla.DataPortal.FetchChild(Of LotNumberTransactionInfoList)(newLotNumbers)
        End Function

        ''' <summary>
        ''' Fetches the lots by id, then spreads QuantityToAssign over them in the order the query
        ''' returned them. For example, 10 over lots of 4, 8 and 5: the first keeps 4 and 6 remain,
        ''' the second is cut to 6 and 0 remain, and the third is cut to 0. When the total exceeds
        ''' the sum of the lots, each lot keeps its full quantity.
        ''' </summary>
        Public Shared Function GetList(ByVal lotNumberIds As List(Of Integer), ByVal QuantityToAssign As Decimal) As LotNumberTransactionInfoList
            Dim objectToReturn As LotNumberTransactionInfoList = Csla.DataPortal.FetchChild(Of LotNumberTransactionInfoList)(lotNumberIds)

            For Each o As LotNumberTransactionInfo In objectToReturn
                If QuantityToAssign < o.Quantity Then
                    o.Quantity = QuantityToAssign
                    QuantityToAssign = 0
                ElseIf QuantityToAssign >= o.Quantity Then
                    QuantityToAssign -= o.Quantity
                End If
            Next

            Return objectToReturn
        End Function

        Friend Shared Function GetList(ByVal component As ITrackingAssemblyComponent) As LotNumberTransactionInfoList
            Return Csla.DataPortal.FetchChild(Of LotNumberTransactionInfoList)(component)
        End Function

        ''' <summary>
        ''' Imports lots from a DataTable. Each row that is read without error is deleted from the
        ''' caller's table. Each failing row stays there, with its exception message in the added
        ''' Error column. When the fetch ends, the table therefore holds only the rows that need
        ''' correcting.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal LotNumbers As DataTable)
            Me.RaiseListChangedEvents = False
            Dim hasUseByDateColumn As Boolean = Me.ValidateDataTable(LotNumbers)
            Dim columnError As DataColumn = New DataColumn("Error", GetType(String))
            LotNumbers.Columns.Add(columnError)
            ' index is the position of the current row in the shrinking table. It moves forward
            ' only on failure, because a removed row shifts the next row into the same position.
            ' For example, with rows A good, B bad and C good: A is removed at 0, B gets its error
            ' at 0 and index becomes 1, and C is removed at 1, which leaves only B.
            Dim index As Integer = 0

            Using reader As ExtendedSafeDataReader = New ExtendedSafeDataReader(LotNumbers.CreateDataReader)

                While reader.Read()
                    Try
                        Dim lotNumber As String
                        Dim UseByDate As Date?
                        lotNumber = reader.ParseString("LotNumber")
                        UseByDate = Nothing
                        ' When the column exists, an unparsable date fails the row. A null date is
                        ' allowed and stays Nothing.
                        If hasUseByDateColumn AndAlso Not reader.TryParseNullableDate("UseByDate", UseByDate) Then Throw New System.Exception("UseByDate is not a valid date")
                        Dim quantity As Decimal = 0D
                        If Not reader.TryParseDecimal("Quantity", quantity) Then Throw New System.Exception("Quantity is not valid")

                        ' Rows with a blank lot number or a zero quantity are skipped, but still
                        ' count as processed and are removed from the table.
                        If Not String.IsNullOrWhiteSpace(lotNumber) AndAlso quantity <> 0 Then
                            ' Rows with the same lot number and use-by date are merged into one
                            ' item, and their quantities are added together instead of creating
                            ' duplicates.
                            Dim lotNumberTracking As LotNumberTransactionInfo = Me.FirstOrDefault(Function(o) o.LotNumber = lotNumber AndAlso o.UseByDate.Equals(UseByDate))
                            If lotNumberTracking Is Nothing Then
                                Me.Add(LotNumberTransactionInfo.GetObject(lotNumber, UseByDate, quantity))
                            Else
                                lotNumberTracking.Quantity += quantity
                            End If
                        End If

                        LotNumbers.Rows.RemoveAt(index)

                    Catch ex As System.Exception
                        LotNumbers.Rows(index)(columnError) = String.Format("{0}", ex.Message)
                        index += 1
                    End Try
                End While
            End Using
            Me.RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Loads lots only for Lot or SerialAndLot tracking. For any other tracking type the list
        ''' stays empty and no connection is opened.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal transactionLine As ITrackingTransactionLine,
                                ByVal trackingType As Core.Tracking.TrackingCommon.TrackingType)
            Me.RaiseListChangedEvents = False
            If (trackingType = Core.Tracking.TrackingCommon.TrackingType.Lot OrElse
                 trackingType = Core.Tracking.TrackingCommon.TrackingType.SerialAndLot) Then

                Using cm As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    Using cmd As System.Data.SqlClient.SqlCommand = cm.Connection.CreateCommand
                        ' Picks the source in order. First are lot tracking rows already saved for
                        ' this transaction type and line. Next, for a stocktake, is the stocktake
                        ' procedure. Otherwise it is lot numbers created by this line, matched on
                        ' the source product.
                        If ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} WHERE {1} = @TransactionTypeId AND {2} = @TransactionLineId",
                                                                    "[ic].[LotTrack]",
                                                                    "TransactionTypeId",
                                                                    "TransactionLineId"),
                                                      New Dictionary(Of String, Object) From {
                                                          {"@TransactionTypeId", transactionLine.TransactionType},
                                                          {"@TransactionLineId", transactionLine.TransactionLineId}}) Then
                            cmd.CommandType = CommandType.Text
                            ' Saved tracking rows are returned with SourceId null and IsAvailable
                            ' and IsSaved false, so they have the same columns as the other
                            ' queries. ISNULL(...,0) lets a stored null match a parameter value of
                            ' 0 for the location and the child line.
                            cmd.CommandText = String.Format("SELECT LT.*, LN.LotNumber, LN.UseByDate, CAST(NULL AS INT) AS SourceId, " &
                                                            "CAST(0 AS BIT) AS IsAvailable, CAST(0 AS BIT) AS IsSaved " &
                                                            "FROM {0} LT " &
                                                            "INNER JOIN [ic].[LotNumber] LN ON LN.LotNumberId = LT.LotNumberId " &
                                                            "WHERE LT.{1} = @ProductId AND ISNULL(LT.{2},0) = @LocationId AND LT.{3} = @TransactionLineId AND LT.{4} = @TransactionTypeId AND ISNULL(LT.ChildLineId,0) = @ChildLineId ",
                                                            "[ic].[LotTrack]",
                                                            "ProductId",
                                                            "LocationId",
                                                            "TransactionLineId",
                                                            "TransactionTypeId")


                            With cmd.Parameters
                                .AddWithValue("@ProductId", DirectCast(transactionLine, Inventory.Transaction.IProductDetail).ProductDetails.Id)
                                ' Uses the line's location when LocationDetails is valid, and
                                ' otherwise the destination location.
                                .AddWithValue("@LocationId", If(transactionLine.LocationDetails.IsValid,
                                                                transactionLine.LocationDetails.Id,
                                                                transactionLine.DestinationLocationDetails.Id))
                                .AddWithValue("@TransactionTypeId", Convert.ToInt32(transactionLine.TransactionType))
                                .AddWithValue("@TransactionLineId", transactionLine.TransactionLineId)
                                .AddWithValue("@ChildLineId", transactionLine.ChildLineId)

                            End With
                        Else
                            If transactionLine.TransactionType = Core.Enumerations.TransactionType.Stocktake Then

                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.CommandText = "[ic].[getStocktakeLotNumbers]"

                                With cmd.Parameters
                                    .AddWithValue("@ProductId", DirectCast(transactionLine, Inventory.Transaction.IProductDetail).ProductDetails.Id)
                                    .AddWithValue("@LocationId", transactionLine.LocationDetails.Id)
                                    .AddWithValue("@StocktakeLineId", transactionLine.TransactionLineId)
                                End With
                            Else
                                cmd.CommandType = CommandType.Text
                                cmd.CommandText = String.Format("SELECT * FROM {0} 
                                WHERE {1} = @ProductId 
                                AND {2} = @TransactionTypeId 
                                AND {3} = @TransactionLineId
                                AND ISNULL({4},0) = @ChildLineId ",
                                 "[ic].[LotNumber]",
                                 "SourceProductId",
                                 "TransactionTypeId",
                                 "TransactionLineId",
                                 "ChildLineId")

                                With cmd.Parameters
                                    .AddWithValue("@ProductId", DirectCast(transactionLine, Inventory.Transaction.IProductDetail).ProductDetails.Id)
                                    .AddWithValue("@TransactionTypeId", Convert.ToInt32(transactionLine.TransactionType))
                                    .AddWithValue("@TransactionLineId", transactionLine.TransactionLineId)
                                    .AddWithValue("@ChildLineId", transactionLine.ChildLineId)
                                End With
                            End If
                        End If

                        Using reader As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                            While reader.Read()
                                ' The Boolean tells GetObject whether the row came from a
                                ' stocktake, which is only the case when the transaction type is
                                ' Stocktake.
                                Me.Add(LotNumberTransactionInfo.GetObject(reader, transactionLine.TransactionType = Core.Enumerations.TransactionType.Stocktake))
                            End While
                        End Using
                    End Using
                End Using
            End If
            Me.RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Creates one item for each lot number in the request, and each one gets the same use-by
        ''' date and quantity.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal newLotNumbers As Core.Tracking.NewLotNumbers)
            Me.RaiseListChangedEvents = False
            For Each lotNumber As String In newLotNumbers.LotNumbers
                Me.Add(LotNumberTransactionInfo.GetObject(lotNumber, newLotNumbers.UseByDate, newLotNumbers.Quantity))
            Next
            Me.RaiseListChangedEvents = True
        End Sub

        Private Overloads Sub Child_Fetch(ByVal lotNumberIds As List(Of Integer))
            Me.RaiseListChangedEvents = False
            Using cm As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As System.Data.SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' The ids are joined with "','" inside one pair of quotes, so ids 3 and 7 give
                    ' IN ('3','7').
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} IN ('{2}')",
                                                    "[ic].[LotNumber]",
                                                    "LotNumberId",
                                                    lotNumberIds.ConvertAll(Of String)(Function(l) l.ToString).ToDelimeterSeparatedString("','"))

                    Using reader As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While reader.Read()
                            ' Passes True to GetObject for every row read here.
                            Me.Add(LotNumberTransactionInfo.GetObject(reader, True))
                        End While
                    End Using
                End Using
            End Using
            ' Rules are run after loading, because items made from raw rows are not otherwise
            ' checked.
            Me.ToList.ForEach(Sub(l)
                                  l.CheckRules()
                              End Sub)
            Me.RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Builds the list from copies made by GetObject of each item in the given list.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal lotNumberInfoList As LotNumberTransactionInfoList)
            Me.RaiseListChangedEvents = False
            For Each lotNumber As LotNumberTransactionInfo In lotNumberInfoList
                Me.Add(LotNumberTransactionInfo.GetObject(lotNumber))
            Next
            Me.RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Gives an empty list for an assembly component. Only the event flag is toggled.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal component As ITrackingAssemblyComponent)
            Me.RaiseListChangedEvents = False
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

        ''' <summary>
        ''' Gives code in the same assembly the items removed but not yet deleted, for example to
        ''' process them when saving.
        ''' </summary>
        Friend Function GetDeletedList() As Csla.Core.MobileList(Of LotNumberTransactionInfo)
            Return Me.DeletedList
        End Function

        ''' <summary>
        ''' Drops every pending deletion. Once cleared, those items are no longer available through
        ''' GetDeletedList, and AddRange can no longer restore them from it.
        ''' </summary>
        Friend Sub ClearDeletedList()
            Me.DeletedList.Clear()
        End Sub

    End Class

End Namespace
