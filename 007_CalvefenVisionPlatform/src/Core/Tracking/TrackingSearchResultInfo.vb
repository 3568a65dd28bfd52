' Loads lot and serial tracking results for a transaction line and filters them in memory.
' TrackingSearchResultInfoList fills itself from one of two stored procedures: one keyed by
' product, location and filters, the other keyed by the source document line. Each row becomes a
' TrackingSearchResultInfo, and the columns it reads depend on the tracking type. For SerialAndLot
' tracking, lots are read first, and serials from a second result set are attached to their lot's
' nested list. GetFilteredList re-filters an existing result set by text and use-by date, keeping
' either whole lots or trimmed copies that hold only the matching serials.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data

Namespace Core.Tracking
    <Serializable()> _
    Public Class TrackingSearchResultInfo
        Inherits CalvefenReadOnlyBase(Of TrackingSearchResultInfo)

#Region "Properties"
        Private _Id As Integer
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _number As String
        Public ReadOnly Property Number As String
            Get
                Return _number
            End Get
        End Property

        Private _useByDate As Nullable(Of Date)
        Public ReadOnly Property UseByDate As Nullable(Of Date)
            Get
                Return _useByDate
            End Get
        End Property

        Private _quantity As Decimal
        Public ReadOnly Property Quantity As Decimal
            Get
                Return _quantity
            End Get
        End Property

        ''' <summary>
        ''' Holds the owning lot's Id for serials nested under a lot, and Nothing for top-level
        ''' rows.
        ''' </summary>
        Private _parentId As Integer?
        Public ReadOnly Property ParentId As Integer?
            Get
                Return _parentId
            End Get
        End Property

        ''' <summary>
        ''' Created only for SerialAndLot lots. It is Nothing for lot-only and serial-only rows,
        ''' which is how the filter in the list tells the two kinds apart.
        ''' </summary>
        Private _nestedSerialNumbers As TrackingSearchResultInfoList
        Public ReadOnly Property NestedSerialNumbers As TrackingSearchResultInfoList
            Get
                Return _nestedSerialNumbers
            End Get
        End Property
#End Region


#Region "Constructors"
        Private Sub New()
        End Sub
#End Region

#Region "Data Access"
        ''' <summary>
        ''' Top-level row, so no parent Id is recorded.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, trackingType As TrackingCommon.TrackingType) As TrackingSearchResultInfo

            Return DataPortal.FetchChild(Of TrackingSearchResultInfo)(edr, trackingType, Nothing)

        End Function

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, trackingType As TrackingCommon.TrackingType, parentId As Integer?) As TrackingSearchResultInfo

            Return DataPortal.FetchChild(Of TrackingSearchResultInfo)(edr, trackingType, parentId)

        End Function

        ''' <summary>
        ''' The tracking type chooses the column set: lot types read the lot columns and use-by
        ''' date, and Serial reads the serial columns only. Any other type leaves every field at its
        ''' default except the parent Id.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, trackingType As TrackingCommon.TrackingType, parentId As Integer?)
            With edr
                If trackingType = TrackingCommon.TrackingType.Lot OrElse trackingType = TrackingCommon.TrackingType.SerialAndLot Then
                    _Id = .GetInteger("LotNumberId")
                    _number = .GetString("LotNumber")
                    _useByDate = .GetSmartDate("UseByDate").ToNullableDate()
                    ' Stored as an absolute value, so a quantity of -5 in the row reads as 5.
                    _quantity = System.Math.Abs(.GetDecimal("Quantity"))
                    ' SerialAndLot lots start with an empty nested list, which the list's search
                    ' routines fill from the second result set.
                    If trackingType = TrackingCommon.TrackingType.SerialAndLot Then _nestedSerialNumbers = TrackingSearchResultInfoList.NewList()
                ElseIf trackingType = TrackingCommon.TrackingType.Serial Then
                    _Id = .GetInteger("SerialNumberId")
                    _number = .GetString("SerialNumber")
                    _useByDate = Nothing
                    ' Assigning Nothing to a Decimal gives 0, so serial rows report zero quantity.
                    _quantity = Nothing
                End If

                _parentId = parentId
            End With
        End Sub

#End Region

    End Class

    <Serializable()> _
    Public Class TrackingSearchResultInfoList
        Inherits CalvefenReadOnlyListBase(Of TrackingSearchResultInfoList, TrackingSearchResultInfo)

#Region "Business Methods"

#Region "Add Remove Items"
        ''' <summary>
        ''' Lifts the read-only flag only for the duration of the base Add, with list-changed events
        ''' muted, then turns both back on.
        ''' </summary>
        Friend Shadows Sub Add(ByVal item As TrackingSearchResultInfo)
            RaiseListChangedEvents = False
            IsReadOnly = False
            MyBase.Add(item)
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Same unlock-and-relock pattern as Add, so Remove calls succeed on a list that is
        ''' otherwise read-only.
        ''' </summary>
        Protected Overloads Overrides Sub RemoveItem(ByVal index As Integer)
            RaiseListChangedEvents = False
            IsReadOnly = False
            MyBase.RemoveItem(index)
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub
#End Region

#End Region

#Region "Constructors"
        Private Sub New()
            'Private constructor to force search methods

        End Sub
#End Region

#Region "Data Access"

        Friend Shared Function GetList(ByVal trackingSearch As TrackingSearch) As TrackingSearchResultInfoList
            Return DataPortal.FetchChild(Of TrackingSearchResultInfoList)(trackingSearch)
        End Function

        Friend Shared Function GetFilteredList(ByVal trackingSearch As TrackingSearch) As TrackingSearchResultInfoList
            Return DataPortal.FetchChild(Of TrackingSearchResultInfoList)(New SingleCriteria(Of TrackingSearchResultInfoList, TrackingSearch)(trackingSearch))
        End Function

        ''' <summary>
        ''' Returns an empty read-only list, which serves as the nested serial container for
        ''' SerialAndLot lots.
        ''' </summary>
        Friend Shared Function NewList() As TrackingSearchResultInfoList
            Return DataPortal.FetchChild(Of TrackingSearchResultInfoList)()
        End Function

        Private Sub Child_Fetch(ByVal trackingSearch As TrackingSearch)

            RaiseListChangedEvents = False
            IsReadOnly = False
            ' A positive SourceDocumentLineId switches to the source-document procedure; zero or a
            ' negative value uses the product and location search.
            If trackingSearch.TrackingTransactionLine.SourceDocumentLineId > 0 Then
                SearchSourceDocument(trackingSearch)
            Else
                CallSearchRoutine(trackingSearch)
            End If

            IsReadOnly = True

        End Sub

        ''' <summary>
        ''' Builds a new list from the results already held on the search object, without touching
        ''' the database. A lot that fails the filter is still kept when at least one of its serials
        ''' passes.
        ''' </summary>
        Private Sub Child_Fetch(criteria As SingleCriteria(Of TrackingSearchResultInfoList, TrackingSearch))

            RaiseListChangedEvents = False
            IsReadOnly = False

            For Each result In criteria.Value.TrackingSearchResults
                If result.NestedSerialNumbers Is Nothing Then
                    ' A lot or serial only numbered item will be added if it passes filter
                    If IsFiltered(result, criteria.Value.UseByDate, criteria.Value.SearchCriteria) Then Add(result)

                ElseIf IsFiltered(result, criteria.Value.UseByDate, criteria.Value.SearchCriteria) Then
                    ' filter is used as the criteria for searching lots, if the lot is filtered in then the master and all sub items will be returned
                    Add(result)
                ElseIf result.NestedSerialNumbers.Any(Function(s) IsFiltered(s, criteria.Value.UseByDate, criteria.Value.SearchCriteria)) Then

                    ' if the filter is not filtering on the lot but matches a serial number, only the serial number
                    ' is returned, this allows users to browse historic serials
                    Dim trackingItem = result.Clone()
                    ' The removals are made on the clone rather than on result itself. Example:
                    ' lot L1 has serials S1 and S2, and the search text is S2. L1 fails and S2
                    ' matches, so a copy of L1 holding only S2 is added.
                    For Each serial In result.NestedSerialNumbers.Where(Function(s) Not IsFiltered(s, criteria.Value.UseByDate, criteria.Value.SearchCriteria))
                        trackingItem.NestedSerialNumbers.Remove(serial.Id)
                    Next
                    Add(trackingItem)
                End If

            Next

            RaiseListChangedEvents = True
            IsReadOnly = True

        End Sub

        Private Sub Child_Fetch()
            IsReadOnly = True
        End Sub

        ''' <summary>
        ''' Runs the general search for the line's product and location, together with the optional
        ''' use-by date and search text.
        ''' </summary>
        Private Sub CallSearchRoutine(trackingSearch As TrackingSearch)
            Using ctx = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    With trackingSearch
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[ic].[TrackingSearch]"
                        cmd.Parameters.AddWithValue("@ProductId", .TrackingTransactionLine.ProductDetails.Id)
                        ' A missing date is sent as DBNull rather than Nothing.
                        cmd.Parameters.AddWithValue("@UseByDate", IIf(.UseByDate.HasValue, .UseByDate, DBNull.Value))
                        ' Whitespace-only text is sent as NULL here. IsFiltered also ignores null,
                        ' empty or whitespace-only text in the in-memory match.
                        cmd.Parameters.AddWithValue("@SearchCriteria", IIf(String.IsNullOrWhiteSpace(.SearchCriteria), DBNull.Value, .SearchCriteria))
                        ' For stock transfers, the location is the source location when it is
                        ' valid, and the destination otherwise. IsStockIn is True unless the line
                        ' is stock-in with a valid destination; in that case it follows whether
                        ' the source location is valid.
                        If .TrackingTransactionLine.TransactionType = TransactionType.StockTransfer Then
                            cmd.Parameters.AddWithValue("@LocationId", If(.TrackingTransactionLine.LocationDetails.IsValid, .TrackingTransactionLine.LocationDetails.Id, .TrackingTransactionLine.DestinationLocationDetails.Id))
                            cmd.Parameters.AddWithValue("@IsStockIn", If(.TrackingTransactionLine.StockIn AndAlso .TrackingTransactionLine.DestinationLocationDetails.IsValid, _
                                                                          .TrackingTransactionLine.LocationDetails.IsValid, True))
                        Else
                            cmd.Parameters.AddWithValue("@LocationId", .TrackingTransactionLine.LocationDetails.Id)
                            ' For other transaction types, the flag sent is the opposite of the
                            ' line's StockIn value.
                            cmd.Parameters.AddWithValue("@IsStockIn", Not .TrackingTransactionLine.StockIn)
                        End If

                    End With

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' The reader is consumed as two result sets, lots first and serials
                        ' second. Lot types read the first, SerialAndLot also reads the second,
                        ' and Serial skips straight to the second.
                        If trackingSearch.TrackingType = TrackingCommon.TrackingType.Lot OrElse trackingSearch.TrackingType = TrackingCommon.TrackingType.SerialAndLot Then
                            While edr.Read
                                Add(TrackingSearchResultInfo.GetObject(edr, trackingSearch.TrackingType))
                            End While
                            If trackingSearch.TrackingType = TrackingCommon.TrackingType.SerialAndLot Then
                                ' if the tracking is Serial and Lot, each lot has a nested list of serial numbers
                                edr.NextResult()
                                While edr.Read
                                    ' Each serial row is matched to the lot whose Id equals its
                                    ' LotNumberId. For example, a row with LotNumberId 12 goes
                                    ' under the lot loaded from LotNumberId 12, and rows with no
                                    ' matching lot are skipped. The lookup scans the whole list
                                    ' for each row.
                                    Dim lot = Me.FirstOrDefault(Function(i) i.Id.Equals(edr.GetInteger("LotNumberId")))
                                    If lot IsNot Nothing AndAlso lot.NestedSerialNumbers IsNot Nothing Then
                                        lot.NestedSerialNumbers.Add(TrackingSearchResultInfo.GetObject(edr, TrackingCommon.TrackingType.Serial, lot.Id))
                                    End If
                                End While
                            End If

                        ElseIf trackingSearch.TrackingType = TrackingCommon.TrackingType.Serial Then
                            ' The first result set is skipped unread, because serial-only tracking
                            ' needs only the second.
                            edr.NextResult()
                            While edr.Read
                                Add(TrackingSearchResultInfo.GetObject(edr, trackingSearch.TrackingType))
                            End While
                        End If
                    End Using

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Looks up tracking numbers by source document type and line Id only; product, location,
        ''' date and text are not sent. The reader is consumed exactly as in CallSearchRoutine.
        ''' </summary>
        Private Sub SearchSourceDocument(ByVal trackingSearch As TrackingSearch)
            Using ctx = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[TrackingSearchFromSourceDocument]"
                    cmd.Parameters.AddWithValue("@SourceTransactionTypeId", trackingSearch.TrackingTransactionLine.SourceDocumentType)
                    cmd.Parameters.AddWithValue("@SourceTransactionLineId", trackingSearch.TrackingTransactionLine.SourceDocumentLineId)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If trackingSearch.TrackingType = TrackingCommon.TrackingType.Lot OrElse trackingSearch.TrackingType = TrackingCommon.TrackingType.SerialAndLot Then
                            While edr.Read
                                Add(TrackingSearchResultInfo.GetObject(edr, trackingSearch.TrackingType))
                            End While
                            If trackingSearch.TrackingType = TrackingCommon.TrackingType.SerialAndLot Then
                                ' if the tracking is Serial and Lot, each lot has a nested list of serial numbers
                                edr.NextResult()
                                While edr.Read
                                    Dim lot = Me.FirstOrDefault(Function(i) i.Id.Equals(edr.GetInteger("LotNumberId")))
                                    If lot IsNot Nothing AndAlso lot.NestedSerialNumbers IsNot Nothing Then
                                        lot.NestedSerialNumbers.Add(TrackingSearchResultInfo.GetObject(edr, TrackingCommon.TrackingType.Serial, lot.Id))
                                    End If
                                End While
                            End If

                        ElseIf trackingSearch.TrackingType = TrackingCommon.TrackingType.Serial Then
                            edr.NextResult()
                            While edr.Read
                                Add(TrackingSearchResultInfo.GetObject(edr, trackingSearch.TrackingType))
                            End While
                        End If
                    End Using
                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Returns True when the search text is blank or the number contains it, ignoring case,
        ''' provided that any given use-by date is met: the item's own use-by date must be on or
        ''' before it. Example: text "ab" matches number "LAB-01" because "LAB-01" contains "AB".
        ''' </summary>
        Private Function IsFiltered(resultItem As TrackingSearchResultInfo, useByDate As Nullable(Of Date), criteria As String) As Boolean
            If String.IsNullOrWhiteSpace(criteria) OrElse resultItem.Number.ToUpper.Contains(criteria.ToUpper) Then
                If useByDate.HasValue AndAlso useByDate.HasValue Then
                    ' Items with no use-by date fail once a date is given. Serial rows never have
                    ' one, so a date filter never matches a serial on its own.
                    Return If(resultItem.UseByDate.HasValue, resultItem.UseByDate.Value <= useByDate.Value, False)
                End If


                Return True
            End If

            Return False

        End Function

#End Region

    End Class

End Namespace
