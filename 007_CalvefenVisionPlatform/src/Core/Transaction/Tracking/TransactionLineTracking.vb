' Tracks the serial and lot numbers for one transaction line and keeps its quantity left to
' allocate in step with the line's quantity. It checks for duplicate serial numbers and
' over-allocation, and it saves the tracking through stored procedures. GetObject decides whether
' any tracking object is needed, and Child_Fetch loads the lot and serial lists and links them.
' Insert, update and delete all go through DoMerge. DoMerge merges lots before serials because the
' lot merge returns new lot ids that the serials must then point at. The line reference, the two
' lists and the base class's external lot id mapping are the state these steps share.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Tracking.TrackingCommon
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Core
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace Core.Transaction.Tracking


    ''' <summary>
    ''' Child business object that sits under a transaction line and validates and saves that line's
    ''' tracking entries.
    ''' </summary>
    <Serializable()> Public Class TransactionLineTracking
        Inherits TrackingBase(Of TransactionLineTracking)
        Implements ITransactionLineTracking

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Marked NotUndoable, so CSLA undo snapshots neither save nor restore which line this
        ''' tracking belongs to.
        ''' </summary>
        <NotUndoable> Private _TrackingTransactionLineProperty As ITrackingTransactionLine

        ''' <summary>
        ''' Setting the line recomputes the remaining quantity at once, so the value must not be
        ''' Nothing; UpdateRemaining reads its Quantity and ProductDetails.
        ''' </summary>
        Public Property TrackingTransactionLine As ITrackingTransactionLine Implements ITransactionLineTracking.TrackingTransactionLine
            Get
                Return _TrackingTransactionLineProperty
            End Get
            Set(value As ITrackingTransactionLine)
                _TrackingTransactionLineProperty = value
                UpdateRemaining()
            End Set
        End Property

        Public Overrides ReadOnly Property ProductDetails() As ProductDetailInfo
            Get
                ' DirectCast requires the line to implement IProductDetail; any other line type
                ' throws InvalidCastException here.
                Return DirectCast(TrackingTransactionLine, IProductDetail).ProductDetails
            End Get
        End Property

        ''' <summary>
        ''' A stocktake line that is excluded from the count is reported valid whatever its tracking
        ''' holds, so the base rules never block saving it.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                If TypeOf TrackingTransactionLine Is IStocktakeLine Then
                    If DirectCast(TrackingTransactionLine, IStocktakeLine).Include = False Then
                        Return True
                    End If
                End If
                Return MyBase.IsValid
            End Get
        End Property

        ''' <summary>
        ''' CSLA runs rules in ascending priority. The remaining quantity is recomputed at priority
        ''' 1, before the duplicate check and the over-allocation check at priority 2, so both see a
        ''' current figure.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of TransactionLineTracking)(
                AddressOf UpdateQuantityLeftToAllocated, _SerialNumbersProperty, 1)
            ValidationRules.AddRule(Of TransactionLineTracking)(
                AddressOf CheckForDuplicateSerialNumbers, _SerialNumbersProperty, 2)
            ValidationRules.AddRule(Of TransactionLineTracking)(
                AddressOf UpdateQuantityLeftToAllocated, _LotNumbersProperty, 1)

            ValidationRules.AddRule(Of TransactionLineTracking)(
                AddressOf ValidQuantityAllocated, _QuantityLeftToAllocateProperty, 2)

            ' Any change to the serial or lot list also re-runs the rules on
            ' QuantityLeftToAllocate, so ValidQuantityAllocated is checked again after every edit.
            ValidationRules.AddDependentProperty(_SerialNumbersProperty, _QuantityLeftToAllocateProperty)
            ValidationRules.AddDependentProperty(_LotNumbersProperty, _QuantityLeftToAllocateProperty)

        End Sub


        ''' <summary>
        ''' Rule used only for its side effect of refreshing the remaining quantity; it always
        ''' passes.
        ''' </summary>
        Private Shared Function UpdateQuantityLeftToAllocated(ByVal target As TransactionLineTracking, ByVal e As Csla.Validation.RuleArgs) As Boolean

            target.UpdateRemaining()
            Return True
        End Function

        ''' <summary>
        ''' Marks each serial's IsDuplicate flag instead of failing the rule. Duplicates are found
        ''' in the database and within the list itself.
        ''' </summary>
        Private Shared Function CheckForDuplicateSerialNumbers(ByVal target As TransactionLineTracking, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' The database check runs only when RuleState is zero; any other state returns at once
            ' with no query.
            If target.RuleState <> 0 Then
                Return True
            End If

            ' With both lists empty there is nothing to compare. A lot-only line with lots still
            ' goes on to query with an empty serial set.
            If target.SerialNumbers.Count = 0 AndAlso target.LotNumbers.Count = 0 Then
                Return True
            End If

            ' Products that allow duplicate serial numbers skip both the database and the local
            ' checks.
            If target.ProductDetails.AllowDuplicateSerialNos Then
                Return True
            End If

            Dim l_CurrentSerialNumbers As New List(Of String)

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = mgr.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[getDuplicateSerialNumbers]"
                    ' Only entries with SourceId <= 0 are sent, upper-cased and made distinct. For
                    ' example, "ab1" and "AB1" become the single row "AB1".
                    cmd.Parameters.AddWithValue("@ProductId", target.ProductDetails.Id)
                    cmd.Parameters.AddTableParameter("@SerialNumbers",
                        (From obj In target.SerialNumbers
                        Where obj.SourceId <= 0
                        Select obj.SerialNumber.ToUpper).Distinct.ToList)

                    ' Collects each serial number the procedure returns as already existing for
                    ' this product.
                    Using reader = New ExtendedSafeDataReader(cmd.ExecuteReader())
                        Do While reader.Read
                            l_CurrentSerialNumbers.Add(reader.GetString("SerialNumber"))
                        Loop
                    End Using
                End Using
            End Using

            target.SerialNumbers.ToList.ForEach(
                Sub(obj)
                    ' A serial is a duplicate if the database returned exactly that string
                    ' (List.Contains compares case-sensitively). Otherwise it is a duplicate if it
                    ' appears more than once locally, ignoring case; "x1" and "X1" flag each
                    ' other.
                    obj.IsDuplicate = If(l_CurrentSerialNumbers.Contains(obj.SerialNumber) = False,
                        (From obj1 In target.SerialNumbers Where obj.SerialNumber.Equals(obj1.SerialNumber, StringComparison.CurrentCultureIgnoreCase)).Count > 1,
                        True)
                End Sub)

            l_CurrentSerialNumbers = Nothing

            ' Always passes; duplicates reach the UI through the per-item flags.
            Return True
        End Function

        ''' <summary>
        ''' Fails when more has been allocated than the line's quantity. Under-allocation is not an
        ''' error here.
        ''' </summary>
        Private Shared Function ValidQuantityAllocated(ByVal target As TransactionLineTracking, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Stocktake lines left out of the count are not checked.
            If target.TrackingTransactionLine.TransactionType = TransactionType.Stocktake AndAlso target.TrackingTransactionLine.IncludedInStocktake = False Then
                Return True
            End If

            ' Example: quantity 5 with 6 allocated fails with the message below; 5 or fewer
            ' passes.
            If target.TrackingTransactionLine.Quantity < target.GetQuantityAllocated Then
                e.Description = "Tracking over allocated"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Returns Nothing when the product neither requires tracking for this stock direction nor
        ''' needs its tracking updated, so callers must allow for no object.
        ''' </summary>
        Public Shared Function GetObject(transactionLine As ITrackingTransactionLine) As TransactionLineTracking
            If DirectCast(transactionLine, IProductDetail).ProductDetails.IsTrackingRequired(transactionLine.StockIn) OrElse
                DirectCast(transactionLine, IProductDetail).ProductDetails.DoesTrackingNeedUpdating Then
                ' FetchChild calls Child_Fetch with this same line as its criteria.
                Return DataPortal.FetchChild(Of TransactionLineTracking)(transactionLine)
            Else
                Return Nothing
            End If
        End Function

        Private Sub Child_Fetch(transactionLine As ITrackingTransactionLine)

            ' If the tracking doesn't need updating, the object is returned without a line
            ' reference and without loaded lists.
            If DirectCast(transactionLine, IProductDetail).ProductDetails.DoesTrackingNeedUpdating = False Then
                Exit Sub
            End If

            If transactionLine IsNot Nothing Then
                Dim id = Convert.ToInt32(Csla.Utilities.CallByName(transactionLine, "Id", Csla.CallType.Get, Nothing))
            End If

            ' Set through the field, not the property, so UpdateRemaining doesn't run before the
            ' lists below are loaded.
            _TrackingTransactionLineProperty = transactionLine

            ' Both lists are loaded according to the tracking type; the lot list comes first so
            ' the serials can be linked to it below.
            LoadProperty(_LotNumbersProperty, LotNumberTransactionInfoList.GetList(transactionLine, TrackingType))
            LoadProperty(_SerialNumbersProperty, SerialNumberTransactionInfoList.GetList(transactionLine, TrackingType))

            If transactionLine.TransactionType = TransactionType.Stocktake Then
                ' On stocktakes, serials whose SourceId is 0 are also kept in a separate list.
                Dim l_NewSerialNumbers = (From obj In SerialNumbers Where obj.SourceId = 0).ToList
                LoadProperty(_SerialCostTrackingNewNumbersProperty, l_NewSerialNumbers)
            End If

            ' For serial-and-lot products, a serial's LotNumberId first holds its lot's SourceId.
            ' This loop rewrites it to that lot's in-memory Id.
            If TrackingType = Core.Tracking.TrackingCommon.TrackingType.SerialAndLot Then
                For Each l_LotNumber As LotNumberTransactionInfo In LotNumbers
                    For Each l_SerialNumber In From s In SerialNumbers Where s.LotNumberId.Equals(l_LotNumber.SourceId)
                        l_SerialNumber.UpdateLotNumberId(l_LotNumber.Id)
                    Next
                Next
            End If

            ' Runs the rules in the OnFetch state once the lists and links are in place.
            CheckRules(ValidationRuleState.OnFetch)

        End Sub

        ''' <summary>
        ''' Deletion also goes through the merge procedures, unposted, with the line taken from
        ''' Parent.
        ''' </summary>
        Protected Overrides Sub Child_DeleteSelf()

            DoMerge(DirectCast(Me.Parent, ITrackingTransactionLine), False)

        End Sub

        ''' <summary>
        ''' Insert and update share one path; the merge procedures cover both new and existing rows.
        ''' </summary>
        Private Sub Child_Update(parent As ITrackingTransactionLine, isPosted As Boolean)
            DoMerge(parent, isPosted)
        End Sub

        Private Sub Child_Insert(parent As ITrackingTransactionLine, isPosted As Boolean)
            DoMerge(parent, isPosted)
        End Sub

        ''' <summary>
        ''' Lots go first because the lot merge updates each serial's LotNumberId to the newly saved
        ''' lot ids.
        ''' </summary>
        Private Sub DoMerge(parent As ITrackingTransactionLine, isPosted As Boolean)
            If LotNumbers IsNot Nothing Then MergeLotNumbers(parent, isPosted)
            If SerialNumbers IsNot Nothing Then MergeSerialNumbers(parent, isPosted)
            ' MarkOld runs under BypassPropertyChecks so marking the object as saved doesn't
            ' trigger property rules.
            Using BypassPropertyChecks
                MarkOld()
            End Using
        End Sub

        Private Sub MergeLotNumbers(parent As ITrackingTransactionLine, isPosted As Boolean)
            ' Clears the old-to-new lot id mapping before the read loop below fills it again for
            ' this save.
            ResetExternalLotNumberIdField()
            Dim l_ProductDetails = DirectCast(parent, IProductDetail).ProductDetails
            Dim l_StockIn = parent.StockIn

            ' Stocktakes that need tracking updated, and products that need tracking in this
            ' direction, are written. All others skip straight to clearing the deleted list.
            If (parent.TransactionType = TransactionType.Stocktake AndAlso l_ProductDetails.DoesTrackingNeedUpdating) OrElse
                l_ProductDetails.IsTrackingRequired(l_StockIn) Then

                ' When the line's location is invalid and the line is posted, the destination
                ' takes the location's place and the destination becomes 0. For example,
                ' destination 12 gives LocationId 12 and DestinationLocationId 0. Otherwise the
                ' line's location is used with its destination, or 0.
                Dim l_LocationId = If(parent.LocationDetails.IsValid = False AndAlso isPosted = True, If(parent.DestinationLocationDetails?.Id, 0), parent.LocationDetails.Id)
                Dim l_DestinationLocationId = If(parent.LocationDetails.IsValid = False AndAlso isPosted = True, 0, If(parent.DestinationLocationDetails?.Id, 0))

                Dim l_LotNumbers = BuildLotNumberTable(LotNumbers, parent.TransactionType,
                                          parent.TransactionLineId,
                                          parent.ChildLineId,
                                          DirectCast(parent, IProductDetail).ProductDetails.Id,
                                          l_LocationId,
                                          l_DestinationLocationId, isPosted, l_StockIn, parent.WriteTrackingOnProcess, parent.TrackedUnitCost,
                                          parent.CustomerId, parent.SupplierId, parent.JobId, parent.ServiceRequestId, parent.ServiceItemId)

                ' An empty table means no database call.
                If l_LotNumbers.Rows.Count > 0 Then

                    Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                        Using cmd = mgr.Connection.CreateCommand
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandText = "[ic].[mergeLotNumber]"

                            Dim l_Xml = l_LotNumbers
                            cmd.Parameters.AddWithValue("@LotNumbers", l_Xml)
                            cmd.Parameters.AddWithValue("@IsPosted", isPosted)
                            cmd.Parameters.AddWithValue("@UpdateTracking", parent.WriteTrackingOnProcess)
                            cmd.Parameters.AddWithValue("@TransactionDate", parent.TransactionDate)
                            cmd.Parameters.AddWithValue("@TransactionNumber", parent.TransactionNumber)
                            ' The transaction type is sent as its integer value.
                            cmd.Parameters.AddWithValue("@TransactionType", Convert.ToInt32(parent.TransactionType))
                            cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                            cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY")

                            Using reader = New ExtendedSafeDataReader(cmd.ExecuteReader())

                                ' Each row pairs the lot's earlier id with its saved id. A lot
                                ' matches on either its current Id or its SourceId.
                                If reader.Read Then
                                    Do
                                        Dim sourceId = reader.GetInteger("SourceLotNumberId")
                                        Dim lotNumberId = reader.GetInteger("LotNumberId")
                                        Dim lot = LotNumbers.FirstOrDefault(Function(l) l.Id.Equals(sourceId) OrElse l.SourceId.Equals(sourceId))
                                        If lot IsNot Nothing Then
                                            ' The mapping is recorded with the lot's old Id before
                                            ' UpdateId overwrites it; swapping these two calls
                                            ' would lose the old key.
                                            UpdateExternalLotNumberIdField(lot.Id, lotNumberId)
                                            lot.UpdateId(lotNumberId)
                                        End If
                                    Loop While reader.Read
                                    ' Only after every lot has been remapped are the serials'
                                    ' LotNumberId values translated through GetLotNumberId.
                                    If SerialNumbers.Count > 0 Then
                                        For Each sNo In SerialNumbers
                                            sNo.UpdateLotNumberId(GetLotNumberId(sNo.LotNumberId))
                                        Next
                                    End If
                                End If

                            End Using
                        End Using
                    End Using

                End If
            End If

            ' Runs whether or not anything was written, so pending lot deletions are dropped after
            ' every merge.
            LotNumbers.ClearDeletedList()

        End Sub

        ''' <summary>
        ''' Saves the serial entries for the line in the same way as the lots and applies the new
        ''' ids that come back.
        ''' </summary>
        Private Sub MergeSerialNumbers(parent As ITrackingTransactionLine, isPosted As Boolean)

            Dim l_ProductDetails = DirectCast(parent, IProductDetail).ProductDetails
            Dim l_StockIn = parent.StockIn

            ' The direction written to the table is always stock-in for stocktakes and stock-out
            ' for unposted lines; otherwise it is the line's own.
            If parent.TransactionType = TransactionType.Stocktake Then
                l_StockIn = True
            ElseIf isPosted = False Then
                l_StockIn = False
            End If

            ' The requirement check uses the line's own StockIn, not the adjusted direction above.
            If (parent.TransactionType = TransactionType.Stocktake AndAlso l_ProductDetails.DoesTrackingNeedUpdating) OrElse
                l_ProductDetails.IsTrackingRequired(parent.StockIn) Then

                Dim l_LocationId = If(parent.LocationDetails.IsValid = False AndAlso isPosted = True, If(parent.DestinationLocationDetails?.Id, 0), parent.LocationDetails.Id)
                Dim l_DestinationLocationId = If(parent.LocationDetails.IsValid = False AndAlso isPosted = True, 0, If(parent.DestinationLocationDetails?.Id, 0))
                Dim l_SerialNumbers = SerialNumbers
                ' A stocktake counted as zero sends a freshly fetched serial list that has been
                ' cleared, not the in-memory edits.
                If parent.TransactionType = TransactionType.Stocktake AndAlso parent.Quantity = 0 Then
                    l_SerialNumbers = GetObject(parent).SerialNumbers
                    l_SerialNumbers.Clear()
                End If

                Dim l_SerialNumbersTable = BuildSerialNumberTable(l_SerialNumbers, parent.TransactionType,
                                          parent.TransactionLineId,
                                          parent.ChildLineId,
                                          DirectCast(parent, IProductDetail).ProductDetails.Id,
                                          l_LocationId,
                                          l_DestinationLocationId, isPosted, l_StockIn, parent.WriteTrackingOnProcess, parent.TrackedUnitCost,
                                          parent.CustomerId, parent.SupplierId, parent.JobId, parent.ServiceRequestId, parent.ServiceItemId)


                If l_SerialNumbersTable.Rows.Count > 0 Then

                    Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                        Using cmd = mgr.Connection.CreateCommand
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandText = "[ic].[mergeSerialNumber]"

                            Dim l_Xml = l_SerialNumbersTable
                            cmd.Parameters.AddWithValue("@SerialNumbers", l_Xml)
                            cmd.Parameters.AddWithValue("@IsPosted", isPosted)
                            cmd.Parameters.AddWithValue("@UpdateTracking", parent.WriteTrackingOnProcess)
                            cmd.Parameters.AddWithValue("@TransactionDate", parent.TransactionDate)
                            cmd.Parameters.AddWithValue("@TransactionNumber", parent.TransactionNumber)
                            cmd.Parameters.AddWithValue("@TransactionType", parent.TransactionType)
                            cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                            cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY")

                            Using reader = New ExtendedSafeDataReader(cmd.ExecuteReader())

                                If reader.Read Then
                                    ' Maps each returned source serial id to its saved id.
                                    ' Dictionary.Add throws if the procedure returns the same
                                    ' source id twice.
                                    Dim serialNumberIdUpdateList As New Dictionary(Of Integer, Integer)()
                                    Do
                                        Dim sourceId = reader.GetInteger("SourceSerialNumberId")
                                        Dim serialNumberId = reader.GetInteger("SerialNumberId")
                                        serialNumberIdUpdateList.Add(sourceId, serialNumberId)
                                    Loop While reader.Read
                                    ' Only serials whose current Id is a returned source id are
                                    ' given their new id; all others keep theirs.
                                    For Each serialNumber In From s In SerialNumbers Where serialNumberIdUpdateList.ContainsKey(s.Id)
                                        serialNumber.UpdateId(serialNumberIdUpdateList(serialNumber.Id))
                                    Next
                                End If

                            End Using
                        End Using
                    End Using

                End If
            End If

            ' Pending serial deletions are dropped after every merge, written or not.
            SerialNumbers.ClearDeletedList()

        End Sub

        ''' <summary>
        ''' Calls a procedure to reduce stock-in tracking for the product at the line's location,
        ''' for either serials or lots.
        ''' </summary>
        Private Sub ReduceQuantityTracking(parent As ITrackingTransactionLine, forLot As Boolean)

            Dim l_Parent = parent

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[reduceStockInTracking]"

                    cmd.Parameters.AddWithValue("@ProductId", DirectCast(l_Parent, IProductDetail).ProductDetails.Id)
                    cmd.Parameters.AddWithValue("@LocationId", l_Parent.LocationDetails.Id)
                    cmd.Parameters.AddWithValue("@IsSerial", Not forLot)
                    cmd.Parameters.AddWithValue("@IsLot", forLot)
                    Dim l_Quantity As Decimal
                    If l_Parent.TransactionType = TransactionType.Stocktake AndAlso TypeOf parent Is IStocktakeLine Then
                        Dim l_StocktakeLine = DirectCast(parent, IStocktakeLine)
                        ' Stocktake example: counted 0 with 4 on hand sends 4. Counted equal to on
                        ' hand, say 3 and 3 or 0 and 0, sends 0. Counted 5 with 3 on hand sends
                        ' the counted 5.
                        If l_StocktakeLine.Quantity = 0 AndAlso l_StocktakeLine.Quantity <> l_StocktakeLine.QuantityOnHand Then
                            l_Quantity = l_StocktakeLine.QuantityOnHand
                        Else
                            l_Quantity = If(l_StocktakeLine.Quantity = l_StocktakeLine.QuantityOnHand, 0, l_Parent.Quantity)
                        End If
                    Else
                        l_Quantity = l_Parent.Quantity
                    End If
                    cmd.Parameters.AddWithValue("@Quantity", l_Quantity)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY")

                    cmd.ExecuteNonQuery()

                End Using
            End Using

            l_Parent = Nothing

        End Sub

        ''' <summary>
        ''' Serial products count valid serials. Lot and serial-and-lot products both count valid
        ''' lots. Any other type counts 0.
        ''' </summary>
        Protected Overrides Function GetQuantityAllocated() As Decimal
            If ProductDetails.IsTrackingRequired(TrackingTransactionLine.StockIn) Then
                Select Case TrackingType
                    Case Core.Tracking.TrackingCommon.TrackingType.Serial
                        Return SerialNumbers.ValidCount
                    Case Core.Tracking.TrackingCommon.TrackingType.Lot,
                         Core.Tracking.TrackingCommon.TrackingType.SerialAndLot
                        Return LotNumbers.ValidCount
                    Case Else
                        Return 0
                End Select
            Else
                ' Without required tracking, the whole quantity counts as allocated, so the
                ' remaining quantity is 0.
                Return TrackingTransactionLine.Quantity
            End If
        End Function

        ''' <summary>
        ''' Remaining equals quantity minus allocated. For example, 10 with 7 valid serials leaves
        ''' 3, and 6 allocated against 5 leaves -1.
        ''' </summary>
        Public Sub UpdateRemaining()
            ' LoadProperty sets the value without running rules, so calling this from a rule
            ' doesn't re-enter the rules.
            LoadProperty(Of Decimal)(_QuantityLeftToAllocateProperty, TrackingTransactionLine.Quantity - GetQuantityAllocated())
        End Sub
    End Class

End Namespace
