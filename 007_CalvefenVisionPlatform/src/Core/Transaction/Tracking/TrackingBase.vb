' Base class for transaction lines that carry serial and lot tracking, held as CSLA child lists.
' The tracking type is worked out from the product details. Validation and change events are
' passed up from the serial and lot lists so that the parent line sees edits to them. Derived
' classes call BuildSerialNumberTable and BuildLotNumberTable to turn those lists into parameter
' tables of tracking rows: first rows that reverse deleted entries, then rows for current entries,
' plus an extra row when posted with writeTrackingOnProcess set. A private map from external lot
' ids to ids is filled with UpdateExternalLotNumberIdField, read with GetLotNumberId and dropped
' with ResetExternalLotNumberIdField.
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.General
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Inventory
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Transaction.Tracking

    ''' <summary>
    ''' T refers to the derived class itself, so Clone and the registered properties are typed to
    ''' the concrete tracking class.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class TrackingBase(Of T As TrackingBase(Of T))
        Inherits CalvefenGeneralBusinessBase(Of T)
        Implements ITrackingBase

#Region "Properties"

#Region "Fields"

        ''' <summary>
        ''' Value that Id returns for every instance of this class, so tracking objects report id 0
        ''' unless a derived class overrides Id.
        ''' </summary>
        Protected Const SPLIT_LOT_ID As Int32 = 0

        Private Shared ReadOnly _SystemDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.SystemDate)
        ''' <summary>
        ''' Declared Protected so derived classes can load the value; this class only reads it
        ''' through QuantityLeftToAllocate.
        ''' </summary>
        Protected Shared ReadOnly _QuantityLeftToAllocateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityLeftToAllocate)
        Protected Shared ReadOnly _SerialNumbersProperty As PropertyInfo(Of SerialNumberTransactionInfoList) = RegisterProperty(Of SerialNumberTransactionInfoList)(Function(p) p.SerialNumbers)
        ''' <summary>
        ''' A plain List, not a CSLA child list, so IsValid, CheckRules and OnChildChanged do not
        ''' look at it.
        ''' </summary>
        Protected Shared ReadOnly _SerialCostTrackingNewNumbersProperty As PropertyInfo(Of List(Of SerialNumberTransactionInfo)) = RegisterProperty(Of List(Of SerialNumberTransactionInfo))(Function(p) p.SerialCostTrackingNewNumbers)
        Protected Shared ReadOnly _LotNumbersProperty As PropertyInfo(Of LotNumberTransactionInfoList) = RegisterProperty(Of LotNumberTransactionInfoList)(Function(p) p.LotNumbers)


        ''' <summary>
        ''' Map from external lot id to id. It stays Nothing until the first
        ''' UpdateExternalLotNumberIdField call and is set back to Nothing by
        ''' ResetExternalLotNumberIdField.
        ''' </summary>
        Private _externalLotNumberIdField As Dictionary(Of Int32, Int32)

#End Region

#Region "Public"

        Public Overrides ReadOnly Property Id As Int32
            Get
                Return SPLIT_LOT_ID
            End Get
        End Property

        Public ReadOnly Property QuantityLeftToAllocate As Decimal Implements ITrackingBase.QuantityLeftToAllocate
            Get
                Return GetProperty(Of Decimal)(_QuantityLeftToAllocateProperty)
            End Get
        End Property

        Public ReadOnly Property SerialNumbers As SerialNumberTransactionInfoList Implements ITrackingBase.SerialNumbers
            Get
                Return GetProperty(Of SerialNumberTransactionInfoList)(_SerialNumbersProperty)
            End Get
        End Property
        Public ReadOnly Property SerialCostTrackingNewNumbers As List(Of SerialNumberTransactionInfo)
            Get
                Return GetProperty(Of List(Of SerialNumberTransactionInfo))(_SerialCostTrackingNewNumbersProperty)
            End Get
        End Property

        Public ReadOnly Property LotNumbers As LotNumberTransactionInfoList Implements ITrackingBase.LotNumbers
            Get
                Return GetProperty(Of LotNumberTransactionInfoList)(_LotNumbersProperty)
            End Get
        End Property

#End Region

#Region "Protected"

        Protected MustOverride Function GetQuantityAllocated() As Decimal

        Friend ReadOnly Property SystemDate() As Date
            Get
                ' Loaded only when the field does not yet exist, so the first read fixes the date
                ' for the life of this object, even if the manager's system date changes later.
                If Not FieldManager.FieldExists(_SystemDateProperty) Then LoadProperty(_SystemDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
                Return GetProperty(_SystemDateProperty)
            End Get
        End Property

#End Region

#End Region

        Public MustOverride ReadOnly Property ProductDetails() As ProductDetailInfo Implements ITrackingBase.ProductDetails

        Public ReadOnly Property TrackingType As TrackingCommon.TrackingType Implements ITrackingBase.TrackingType
            Get
                ' With no product details there is nothing to track, so the result is None.
                If ProductDetails Is Nothing Then Return TrackingCommon.TrackingType.None

                With ProductDetails
                    ' The combined case must be tested first; otherwise a product tracked both
                    ' ways would come back as Serial.
                    If .IsSerialTracked AndAlso .IsLotTracked Then Return TrackingCommon.TrackingType.SerialAndLot
                    If .IsSerialTracked Then Return TrackingCommon.TrackingType.Serial
                    If .IsLotTracked Then Return TrackingCommon.TrackingType.Lot
                End With
                Return TrackingCommon.TrackingType.None
            End Get
        End Property

        ''' <summary>
        ''' Reports only this object's own dirtiness. Edits inside the child lists still count
        ''' because OnChildChanged calls PropertyHasChanged, which marks this object dirty.
        ''' </summary>
        Public Overrides ReadOnly Property IsDirty As Boolean
            Get
                Return IsSelfDirty
            End Get
        End Property

        Public Overridable ReadOnly Property IsValid As Boolean
            Get
                ' A list that is Nothing counts as valid, so a line with no tracking lists is
                ' valid when its own rules pass.
                If IsSelfValid AndAlso
                     (SerialNumbers Is Nothing OrElse SerialNumbers.IsValid()) AndAlso
                     (LotNumbers Is Nothing OrElse LotNumbers.IsValid()) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public Function Clone() As T
            ' Property checks are bypassed while cloning so that authorization and rule checks do
            ' not run during the copy.
            Using BypassPropertyChecks
                Return CType(GetClone(), T)
            End Using
        End Function

#Region "Validation"

        ''' <summary>
        ''' Runs this object's rules first, then the rules of each serial and each lot entry with
        ''' the same state.
        ''' </summary>
        Public Overrides Sub CheckRules(ByVal state As ValidationRuleState)
            MyBase.CheckRules(state)

            For Each serialNumber In SerialNumbers
                serialNumber.CheckRules(state)
            Next

            For Each lotNumber In LotNumbers
                lotNumber.CheckRules(state)
            Next
        End Sub

        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            If TypeOf e.ChildObject Is SerialNumberTransactionInfoList OrElse
             TypeOf e.ChildObject Is SerialNumberTransactionInfo Then
                ' A change to the IsDuplicate flag alone does not re-raise the SerialNumbers
                ' change. List-level events, which have no property arguments, and all other
                ' serial edits do.
                If e.PropertyChangedArgs Is Nothing OrElse e.PropertyChangedArgs.PropertyName <> "IsDuplicate" Then
                    PropertyHasChanged(_SerialNumbersProperty.Name)
                End If

                ' For products tracked by serial and lot, a serial change can alter what the lot
                ' quantities must add up to. Each lot's Quantity rule is therefore checked again
                ' and the LotNumbers change is raised.
                If TrackingType = TrackingCommon.TrackingType.SerialAndLot Then
                    For Each item In LotNumbers
                        item.CheckRules(LotNumberTransactionInfo._QuantityProperty)
                    Next
                    PropertyHasChanged(_LotNumbersProperty.Name)
                End If
            ElseIf TypeOf e.ChildObject Is LotNumberTransactionInfoList OrElse
             TypeOf e.ChildObject Is LotNumberTransactionInfo Then
                PropertyHasChanged(_LotNumbersProperty.Name)
            End If

        End Sub

#End Region

#Region "Constructors"


        Protected Sub New()
            ' With IEditableObject disabled, data binding's BeginEdit and EndEdit calls do not
            ' take edit snapshots of this object.
            DisableIEditableObject = True
        End Sub

#End Region

#Region "Data Access"

        Protected Overridable Sub Child_DeleteSelf()
            ' The default throws, so every derived class that can be deleted as a child must
            ' override this.
            Throw New NotImplementedException("This must be overriden.")
        End Sub

#End Region

        ''' <summary>
        ''' Builds the serial parameter table in two passes: reversal rows for entries in the
        ''' deleted list, then rows for the current entries. Direction comes from stockIn; for
        ''' example, stockIn True gives current rows +1 and reversal rows -1, and stockIn False
        ''' gives the opposite.
        ''' </summary>
        Protected Function BuildSerialNumberTable(serialNumbers As SerialNumberTransactionInfoList, transactionType As TransactionType,
                                                  transactionLineId As Int32, childLineId As Int32, productId As Int32, sourceLocationId As Int32, destinationLocationId As Int32,
                                                  isPosted As Boolean, stockIn As Boolean, writeTrackingOnProcess As Boolean, trackedUnitCost As Decimal, customerId As Int32, supplierId As Int32,
                                                  jobId As Int32, serviceRequestId As Int32, serviceItemId As Int32) As DataTable

            Using dtSerialNumbers As DataTable = TrackingCommon.BuildSerialNumberUpdateParamTable()

                Dim deletedSerials = serialNumbers.GetDeletedList()

                Dim resetLine As Int32
                Dim isNewLine As Boolean
                Dim isUpdateLine As Boolean = False
                Dim multiplier As Int32 = If(stockIn, 1, -1)

                For Each serial In deletedSerials
                    ' Deleted serials are reversed on a posted stocktake. For other transaction
                    ' types they are reversed only when they have no source (SourceId of 0 or
                    ' less) or are flagged as saved.
                    If (transactionType = TransactionType.Stocktake AndAlso isPosted) _
                     OrElse (transactionType <> TransactionType.Stocktake AndAlso (serial.SourceId <= 0 OrElse serial.IsSaved)) Then
                        resetLine = serial.Id

                        If transactionType = TransactionType.Stocktake Then
                            ' On a posted stocktake, a serial with a negative Id and a positive
                            ' source is reversed against its source; for example, Id -3 with
                            ' SourceId 17 gives resetLine 17.
                            If isPosted Then resetLine = If(serial.Id < 0 AndAlso serial.SourceId > 0, serial.SourceId, serial.Id)
                            isNewLine = False
                        Else
                            ' Outside stocktakes, a saved serial or one with an Id of 0 or less is
                            ' sent as a new line, and a saved serial is also sent as an update.
                            ' For stocktakes isUpdateLine stays False.
                            isNewLine = (serial.IsSaved OrElse (Not serial.Id > 0))
                            isUpdateLine = serial.IsSaved
                        End If
                        ' Reversal rows are written only before posting, or after posting when
                        ' writeTrackingOnProcess is set. The row carries the opposite of the
                        ' current direction and source id 0.
                        If Not (isPosted) OrElse writeTrackingOnProcess Then _
                            TrackingCommon.AddSerialNumberParamTableRow(dtSerialNumbers, resetLine, 0, serial.SerialNumber, productId, sourceLocationId,
                                                                        destinationLocationId, -multiplier, serial.LotNumberId, transactionType, transactionLineId, childLineId,
                                                                        isUpdateLine, isNewLine, trackedUnitCost, customerId, supplierId,
                                                                        jobId, serviceRequestId, serviceItemId)
                    End If

                Next
                ' Add new or existing tracking records
                For Each serial In serialNumbers

                    ' Before posting, every current serial gets a row with its own Id and
                    ' SourceId, flagged as an update and not as new.
                    If Not isPosted Then
                        TrackingCommon.AddSerialNumberParamTableRow(dtSerialNumbers, serial.Id, serial.SourceId, serial.SerialNumber, productId, sourceLocationId,
                                                                    destinationLocationId, multiplier, serial.LotNumberId, transactionType, transactionLineId, childLineId,
                                                                    Not isPosted, False, trackedUnitCost, customerId, supplierId,
                                                                    jobId, serviceRequestId, serviceItemId)
                    ElseIf serial.SourceId > 0 AndAlso serial.Id > 0 Then
                        ' After posting, only serials with both a positive Id and a positive
                        ' SourceId get a row, flagged as both update and new.
                        TrackingCommon.AddSerialNumberParamTableRow(dtSerialNumbers, serial.Id, serial.SourceId, serial.SerialNumber, productId, sourceLocationId,
                                                                    destinationLocationId, multiplier, serial.LotNumberId, transactionType, transactionLineId, childLineId,
                                                                    isPosted, True, trackedUnitCost, customerId, supplierId,
                                                                    jobId, serviceRequestId, serviceItemId)
                    End If
                    ' When posting with writeTrackingOnProcess, a further row records the
                    ' movement. It uses the source serial's id when a source exists, otherwise the
                    ' serial's own Id, with source id 0 and both flags False.
                    If isPosted AndAlso writeTrackingOnProcess Then
                        Dim lineSourceSerial As SerialNumberDetailInfo = Nothing
                        Dim serialMultiplyer = multiplier
                        If serial.SourceId > 0 Then
                            lineSourceSerial = SerialNumberDetailInfo.GetObject(serial.SourceId)
                            ' On a stocktake, a source serial that is still available needs no
                            ' movement, so its multiplier becomes 0 and no row is added.
                            If transactionType = TransactionType.Stocktake AndAlso lineSourceSerial.IsAvailable Then serialMultiplyer = 0
                        End If
                        If serialMultiplyer <> 0 Then _
                            TrackingCommon.AddSerialNumberParamTableRow(dtSerialNumbers, If(lineSourceSerial Is Nothing, CType(Nothing, Nullable(Of Int32)), lineSourceSerial.Id).GetValueOrDefault(serial.Id), 0, serial.SerialNumber, productId, sourceLocationId,
                                                                        destinationLocationId, serialMultiplyer, serial.LotNumberId, transactionType, transactionLineId, childLineId,
                                                                        False, False, trackedUnitCost, customerId, supplierId,
                                                                        jobId, serviceRequestId, serviceItemId)
                    End If

                Next
                Return dtSerialNumbers
            End Using
        End Function
        ''' <summary>
        ''' Builds the lot parameter table in the same two passes as the serial table. Here amounts
        ''' come from each lot's Quantity instead of a unit multiplier.
        ''' </summary>
        Protected Function BuildLotNumberTable(lotNumbers As LotNumberTransactionInfoList, transactionType As TransactionType,
                                                  transactionLineId As Int32, childLineId As Int32, productId As Int32, sourceLocationId As Int32, destinationLocationId As Int32,
                                                  isPosted As Boolean, stockIn As Boolean, writeTrackingOnProcess As Boolean, trackedUnitCost As Decimal, customerId As Int32, supplierId As Int32,
                                                  jobId As Int32, serviceRequestId As Int32, serviceItemId As Int32) As DataTable

            Using dtLotNumbers As DataTable = TrackingCommon.BuildLotNumberUpdateParamTable()
                Dim deletedLotNumbers = lotNumbers.GetDeletedList()
                ' Only deleted lots with a positive Id are considered for reversal.
                Dim availableLotData = From ln In deletedLotNumbers
                                       Where ln.Id > 0


                If availableLotData IsNot Nothing AndAlso availableLotData.Count > 0 Then
                    Dim resetLine As Int32
                    Dim isNewLine As Boolean
                    Dim isUpdateLine As Boolean = False
                    ' Starts as the given source location; once a posted stocktake sets it to 0,
                    ' later deleted lots in this call keep 0.
                    Dim resetSourceLocationId As Int32 = sourceLocationId

                    For Each lot In availableLotData
                        If (transactionType = TransactionType.Stocktake AndAlso isPosted) _
                         OrElse (transactionType <> TransactionType.Stocktake AndAlso (lot.SourceId <= 0 OrElse lot.IsSaved)) Then
                            resetLine = lot.Id

                            If transactionType = TransactionType.Stocktake Then
                                If isPosted Then
                                    resetLine = If(lot.Id < 0 AndAlso lot.SourceId > 0, lot.SourceId, lot.Id)
                                    ' Deleted lots on a posted stocktake are reversed with source
                                    ' location 0. The rows for the current lots below keep the
                                    ' given source location.
                                    resetSourceLocationId = 0
                                End If
                                isNewLine = False
                            Else
                                ' Outside stocktakes, a saved lot is sent as both new and update;
                                ' otherwise both flags are False, because isUpdateLine is
                                ' reassigned on each pass.
                                isNewLine = lot.IsSaved
                                isUpdateLine = lot.IsSaved
                            End If
                            ' The reversal row carries the negated lot quantity; for example, a
                            ' deleted lot of 4 gives -4.
                            If Not isPosted OrElse writeTrackingOnProcess Then _
                                TrackingCommon.AddLotNumberParamTableRow(dtLotNumbers, resetLine, lot.SourceId, lot.LotNumber, Nothing, productId, resetSourceLocationId,
                                                                         destinationLocationId, -lot.Quantity, transactionType, transactionLineId, childLineId,
                                                                         isUpdateLine, isNewLine, trackedUnitCost, customerId, supplierId,
                                                                         jobId, serviceRequestId, serviceItemId)
                        End If
                    Next
                End If
                ' Add new or existing tracking records
                If lotNumbers IsNot Nothing AndAlso lotNumbers.Count > 0 Then
                    For Each lot In lotNumbers
                        Dim trackingQuantity As Decimal
                        If transactionType = TransactionType.Stocktake Then
                            ' For stocktakes, the detail record of the lot's source, or of the lot
                            ' itself when it has no negative Id with a source, decides the amount
                            ' to post.
                            Dim lotSource = LotNumberDetailInfo.GetObject(If(lot.Id < 0 AndAlso lot.SourceId > 0, lot.SourceId, lot.Id))
                            If lotSource.IsSaved Then
                                trackingQuantity = lot.Quantity
                            Else
                                ' An unsaved source posts only the difference; for example, source
                                ' 10 and counted 7 gives -3, and equal amounts give 0.
                                trackingQuantity = If(lotSource.Quantity = lot.Quantity, 0, lot.Quantity - lotSource.Quantity)
                            End If
                        Else
                            ' Outside stocktakes the quantity is signed by direction; for example,
                            ' 5 with stockIn False gives -5.
                            trackingQuantity = If(stockIn, lot.Quantity, -lot.Quantity)
                        End If

                        ' A row is written before posting, or after posting when both ids are
                        ' positive. It is flagged as an update when the lot has a positive Id or
                        ' is unposted, and as new when posted.
                        If Not isPosted OrElse (lot.SourceId > 0 AndAlso lot.Id > 0) Then TrackingCommon.AddLotNumberParamTableRow(dtLotNumbers, lot.Id, lot.SourceId, lot.LotNumber, lot.UseByDate, productId, sourceLocationId,
                                                                    destinationLocationId, trackingQuantity, transactionType, transactionLineId, childLineId,
                                                                        lot.Id > 0 OrElse (Not isPosted), isPosted, trackedUnitCost, customerId, supplierId,
                                                                    jobId, serviceRequestId, serviceItemId)
                        ' The extra posted row takes the source lot's id and lot number when a
                        ' source exists, else the lot's own, with source id 0 and the same
                        ' tracking quantity.
                        If isPosted AndAlso writeTrackingOnProcess Then
                            Dim lineSourceLotNumber As LotNumberDetailInfo = Nothing
                            If lot.SourceId > 0 Then lineSourceLotNumber = LotNumberDetailInfo.GetObject(lot.SourceId)
                            TrackingCommon.AddLotNumberParamTableRow(dtLotNumbers, If(lineSourceLotNumber Is Nothing, CType(Nothing, Nullable(Of Int32)), lineSourceLotNumber.Id).GetValueOrDefault(lot.Id), 0, If(lineSourceLotNumber IsNot Nothing, lineSourceLotNumber.LotNumber, lot.LotNumber), lot.UseByDate, productId, sourceLocationId,
                                                                    destinationLocationId, trackingQuantity, transactionType, transactionLineId, childLineId,
                                                                    False, False, trackedUnitCost, customerId, supplierId,
                                                                    jobId, serviceRequestId, serviceItemId)
                        End If
                    Next

                End If
                Return dtLotNumbers
            End Using

        End Function


        ''' <summary>
        ''' Only the first id recorded for an external id is kept; later calls with the same
        ''' external id are ignored.
        ''' </summary>
        Protected Sub UpdateExternalLotNumberIdField(externalId As Int32, id As Int32)
            If Me._externalLotNumberIdField Is Nothing Then Me._externalLotNumberIdField = New Dictionary(Of Int32, Int32)
            If Not Me._externalLotNumberIdField.ContainsKey(externalId) Then Me._externalLotNumberIdField.Add(externalId, id)
        End Sub

        Protected Sub ResetExternalLotNumberIdField()
            Me._externalLotNumberIdField = Nothing
        End Sub
        Protected Function GetLotNumberId(externalId As Int32) As Int32

            ' Falls back to the given id when no map exists or the key is missing; for example, 42
            ' with an empty map returns 42.
            If _externalLotNumberIdField Is Nothing OrElse Not Me._externalLotNumberIdField.ContainsKey(externalId) Then Return externalId

            Return Me._externalLotNumberIdField(externalId)

        End Function

        ''' <summary>
        ''' Shadows rather than overrides, so this runs only when called through this type or a
        ''' derived type. Clearing the lists removes their entries and CSLA lists keep removed
        ''' non-new items in their deleted lists, where the build methods turn them into reversal
        ''' rows.
        ''' </summary>
        Public Shadows Sub MarkDeleted()
            Using BypassPropertyChecks
                MyBase.MarkDeleted()

                If SerialNumbers IsNot Nothing Then SerialNumbers.Clear()
                If LotNumbers IsNot Nothing Then LotNumbers.Clear()
            End Using
        End Sub


        ''' <summary>
        ''' Mark this instance as dirty. This action is permitted to allow flagging 
        ''' a record as dirty in BTCM such that it will be saved even if though no
        ''' child objects contain changes which is necessiatated by 3P requirements.
        ''' </summary>
        Friend Sub MarkAsDirty()
            ' Passing True marks the object dirty without raising a property-changed notification
            ' for the change.
            MyBase.MarkDirty(True)
        End Sub

    End Class

End Namespace
