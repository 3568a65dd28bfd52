Imports System.ComponentModel
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Core.Transaction.Tracking


    ''' <summary>
    ''' List used to track serial numbers for a transaction.
    ''' </summary>
    <Serializable()>
    Public Class SerialNumberTransactionInfoList
        Inherits CalvefenBusinessListBase(Of SerialNumberTransactionInfoList, SerialNumberTransactionInfo)

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Gets the root parent of this list.
        ''' </summary>
        Friend ReadOnly Property RootParent() As TransactionLineTracking
            Get
                ' Yields Nothing when the parent is missing or is not a TransactionLineTracking;
                ' AddNewCore, AddRange, ClearItems and RemoveItems all reach through this property
                ' without a check, so they require the list to be parented by a
                ' TransactionLineTracking.
                Return TryCast(Parent, TransactionLineTracking)
            End Get
        End Property

        ''' <summary>
        ''' Gets the number of list entries that are valid.
        ''' </summary>
        Public ReadOnly Property ValidCount() As Integer
            Get
                ' Counts entries whose own IsValid is true; for example five entries of which two
                ' have broken rules give 3, while Count would give 5.
                Return Enumerable.Count(Me, Function(s) s.IsValid)
            End Get
        End Property

        ''' <summary>
        ''' Reached through the binding AddNew path; it creates a blank entry, appends it and then
        ''' runs its rules so the new row shows its broken rules at once.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim NewSerialNumber = SerialNumberTransactionInfo.NewObject
            MyBase.Add(NewSerialNumber)
            NewSerialNumber.CheckRules()

            ' On stocktake lines the very same instance is also recorded in the root parent's
            ' SerialCostTrackingNewNumbers, so both collections refer to one object and
            ' RemoveItems must later remove it from both.
            If Me.RootParent.TrackingTransactionLine.TransactionType = TransactionType.Stocktake Then
                Me.RootParent.SerialCostTrackingNewNumbers.Add(NewSerialNumber)
            End If

            Return NewSerialNumber
        End Function

        ''' <summary>
        ''' Merges another list into this one with per-item notifications switched off and one
        ''' ItemAdded raised at the end. Shadows hides the base AddRange only when the call is made
        ''' through this type.
        ''' </summary>
        Public Shadows Sub AddRange(ByVal range As SerialNumberTransactionInfoList)

            RaiseListChangedEvents = False
            For Each serial In range
                ' Only entries with a positive SourceId are checked for duplicates; new entries
                ' (SourceId zero or less) are always appended. Example: with SourceId 12 already
                ' present, an incoming 12 is skipped while an incoming 0 is added.
                If Not (serial.SourceId > 0 AndAlso Me.Any(Function(o) o.SourceId = serial.SourceId)) Then
                    MyBase.Add(serial)
                End If

                ' Remove item from deleted list if it  is there
                If serial.SourceId <> Nothing Then
                    ' For a numeric SourceId, Nothing means zero, so this runs for every non-zero
                    ' source, including skipped duplicates; taking the match out of DeletedList
                    ' means a serial number re-added after removal is no longer treated as
                    ' deleted.
                    Dim DeletedItem = DeletedList.FirstOrDefault(Function(o) o.SourceId = serial.SourceId)
                    If DeletedItem IsNot Nothing Then
                        DeletedList.Remove(DeletedItem)
                    End If
                End If

                ' On stocktake lines only new serials (SourceId zero or less) go into the cost
                ' tracking list, mirroring what AddNewCore does for blank entries.
                If Me.RootParent.TrackingTransactionLine.TransactionType = TransactionType.Stocktake AndAlso serial.SourceId <= 0 Then
                    Me.RootParent.SerialCostTrackingNewNumbers.Add(serial)
                End If
            Next
            RaiseListChangedEvents = True

            If Count > 0 Then
                ' One ItemAdded with no index stands for every addition; it fires whenever the
                ' list is non-empty afterwards, even if the range added nothing.
                OnListChanged(New ListChangedEventArgs(ListChangedType.ItemAdded, CType(Nothing, PropertyDescriptor)))
            End If

        End Sub

        ''' <summary>
        ''' Keeps the stocktake cost tracking list in step with the cleared list; the
        ''' null-conditional call tolerates that tracking list being Nothing but still needs
        ''' RootParent.
        ''' </summary>
        Protected Overrides Sub ClearItems()
            RaiseListChangedEvents = False
            MyBase.ClearItems()
            Me.RootParent.SerialCostTrackingNewNumbers?.Clear()
            RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Removes entries whose Id is in idList, matching on Id rather than SourceId. ToList takes
        ''' a snapshot so removing items does not alter the collection being enumerated, and removal
        ''' goes through the base class so its usual handling of removed items still applies.
        ''' </summary>
        Public Sub RemoveItems(idList As List(Of Integer))
            RaiseListChangedEvents = False
            Me.ToList.ForEach(Sub(s)
                                  If idList.Contains(s.Id) Then
                                      MyBase.Remove(s)
                                  End If
                              End Sub)

            If Me.RootParent.TrackingTransactionLine.TransactionType = TransactionType.Stocktake Then

                ' Same snapshot-and-match by Id as above, so an entry created by AddNewCore or
                ' AddRange on a stocktake line leaves both collections together.
                Me.RootParent.SerialCostTrackingNewNumbers.ToList.ForEach(Sub(s)
                                                                              If idList.Contains(s.Id) Then
                                                                                  Me.RootParent.SerialCostTrackingNewNumbers.Remove(s)
                                                                              End If
                                                                          End Sub)
            End If

            RaiseListChangedEvents = True
            ' A single ItemDeleted is raised on every call, even when no Id matched.
            OnListChanged(New ListChangedEventArgs(ListChangedType.ItemDeleted, CType(Nothing, PropertyDescriptor)))

        End Sub

        ''' <summary>
        ''' Requires only a SerialNumber column. Missing names are gathered as a comma-separated
        ''' list and the method either returns True or throws, so the caller does not need to
        ''' inspect the result.
        ''' </summary>
        Private Function ValidateDataTable(ByVal SerialNumbers As DataTable) As Boolean

            Dim Succeed As Boolean
            Dim ColumnList As DataColumnCollection = SerialNumbers.Columns
            Dim ErrorString As String = ""

            If Not ColumnList.Contains("SerialNumber") Then ErrorString &= "SerialNumber,"

            If String.IsNullOrWhiteSpace(ErrorString) Then
                Succeed = True
            Else
                ' The trailing comma is trimmed, e.g. "SerialNumber," becomes "SerialNumber" in
                ' the message.
                Throw New System.Exception(String.Format("Error in import file. The following column(s) could not be found : {0}", ErrorString.Substring(0, ErrorString.Length - 1)))
            End If

            Return Succeed

        End Function

#End Region

#Region " Common Factories "

        ''' <summary>
        ''' Each GetList overload hands its argument to DataPortal.FetchChild, which runs the
        ''' Child_Fetch overload whose parameter type matches that argument.
        ''' </summary>
        Public Shared Function GetList(ByVal SerialNumbers As DataTable) As SerialNumberTransactionInfoList
            Return DataPortal.FetchChild(Of SerialNumberTransactionInfoList)(SerialNumbers)
        End Function
        Friend Shared Function GetList(ByVal transactionLine As ITrackingTransactionLine, ByVal trackingType As TrackingCommon.TrackingType) As SerialNumberTransactionInfoList
            Return DataPortal.FetchChild(Of SerialNumberTransactionInfoList)(transactionLine, trackingType)
        End Function

        Public Shared Function GetList(ByVal newSerialNumbers As NewSerialNumbers) As SerialNumberTransactionInfoList
            Return DataPortal.FetchChild(Of SerialNumberTransactionInfoList)(newSerialNumbers)
        End Function


        Public Shared Function GetList(ByVal parent As LotNumberTransactionInfo) As SerialNumberTransactionInfoList
            Return DataPortal.FetchChild(Of SerialNumberTransactionInfoList)(parent)
        End Function

        Public Shared Function GetList(ByVal serialNumberIds As List(Of Integer)) As SerialNumberTransactionInfoList
            Return DataPortal.FetchChild(Of SerialNumberTransactionInfoList)(serialNumberIds)
        End Function

        Friend Shared Function GetList(ByVal serialNumbers As SerialNumberTransactionInfoList) As SerialNumberTransactionInfoList
            Return DataPortal.FetchChild(Of SerialNumberTransactionInfoList)(serialNumbers)
        End Function

        ''' <summary>
        ''' Has its own name because it takes a bare product id; it runs the Integer Child_Fetch and
        ''' returns every serial number of that product.
        ''' </summary>
        Friend Shared Function GetExistingSerialNumbers(ByVal productId As Integer) As SerialNumberTransactionInfoList
            Return DataPortal.FetchChild(Of SerialNumberTransactionInfoList)(productId)
        End Function

        Friend Shared Function GetList(ByVal component As ITrackingAssemblyComponent) As SerialNumberTransactionInfoList
            Return DataPortal.FetchChild(Of SerialNumberTransactionInfoList)(component)
        End Function

        ''' <summary>
        ''' Private so that instances come only from the factories and the data portal.
        ''' </summary>
        Private Sub New()
            ' Forces use of factories.
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads the serial numbers of one transaction line, but only for Serial or SerialAndLot
        ''' tracking; any other tracking type leaves the list empty. List change events stay off
        ''' while loading and are switched back on at the end.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal transactionLine As ITrackingTransactionLine, ByVal trackingType As TrackingCommon.TrackingType)

            RaiseListChangedEvents = False

            If trackingType = TrackingCommon.TrackingType.Serial OrElse trackingType = TrackingCommon.TrackingType.SerialAndLot Then

                Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                        ' When the line already has SerialTrack rows, entries come from
                        ' SerialTrack joined to SerialNumber, with SourceId forced to NULL and
                        ' IsAvailable and IsSaved forced to 0; otherwise they come from the
                        ' stocktake procedure or straight from SerialNumber.
                        If ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} WHERE {1} = @TransactionTypeId AND {2} = @TransactionLineId", "[ic].[SerialTrack]", "TransactionTypeId", "TransactionLineId"), New Dictionary(Of String, Object) From {{"@TransactionTypeId", transactionLine.TransactionType}, {"@TransactionLineId", transactionLine.TransactionLineId}}) Then

                            cmd.CommandType = CommandType.Text
                            cmd.CommandText = String.Format("SELECT ST.*, SN.SerialNumber, SN.LotNumberId, CAST(NULL AS INT) AS SourceId, CAST(0 AS BIT) AS IsAvailable, CAST(0 AS BIT) AS IsSaved FROM {0} ST INNER JOIN [ic].[SerialNumber] SN ON SN.SerialNumberId = ST.SerialNumberId WHERE ST.{1} = @ProductId AND ISNULL(ST.{2},0) = @LocationId AND ST.{3} = @TransactionLineId AND ST.{4} = @TransactionTypeId AND ISNULL(ST.ChildLineId,0) = @ChildLineId", "[ic].[SerialTrack]", "ProductId", "LocationId", "TransactionLineId", "TransactionTypeId")
                            With cmd.Parameters
                                .AddWithValue("@ProductId", transactionLine.ProductDetails.Id)
                                ' The location falls back to the destination location when
                                ' LocationDetails is not valid, and ISNULL(...,0) makes a row with
                                ' no location match a location id of 0.
                                .AddWithValue("@LocationId", If(transactionLine.LocationDetails.IsValid, transactionLine.LocationDetails.Id, transactionLine.DestinationLocationDetails.Id))
                                .AddWithValue("@TransactionTypeId", Convert.ToInt32(transactionLine.TransactionType))
                                .AddWithValue("@TransactionLineId", transactionLine.TransactionLineId)
                                .AddWithValue("@ChildLineId", transactionLine.ChildLineId)
                            End With
                        Else

                            ' Stocktake lines use a stored procedure filtered only by product,
                            ' location and stocktake line, with no transaction type or child line
                            ' filter.
                            If transactionLine.TransactionType = TransactionType.Stocktake Then
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.CommandText = "[ic].[getStocktakeSerialNumbers]"
                                With cmd.Parameters
                                    .AddWithValue("@ProductId", transactionLine.ProductDetails.Id)
                                    .AddWithValue("@LocationId", transactionLine.LocationDetails.Id)
                                    .AddWithValue("@StocktakeLineId", transactionLine.TransactionLineId)
                                End With
                            Else
                                cmd.CommandType = CommandType.Text
                                ' Here rows are matched on the serial number's source product and
                                ' source location, and ISNULL on the location and the child line
                                ' lets a null column match 0.
                                cmd.CommandText = String.Format("SELECT * FROM {0} 
                                  WHERE {1} = @ProductId 
                                  AND ISNULL({2},0) = @LocationId 
                                  AND {3} = @TransactionLineId 
                                  AND {4} = @TransactionTypeId
                                  AND ISNULL({5},0) = @ChildLineId ", "[ic].[SerialNumber]", "SourceProductId", "SourceLocationId", "TransactionLineId", "TransactionTypeId", "ChildLineId")
                                With cmd.Parameters
                                    .AddWithValue("@ProductId", transactionLine.ProductDetails.Id)
                                    .AddWithValue("@LocationId", transactionLine.LocationDetails.Id)
                                    .AddWithValue("@TransactionTypeId", Convert.ToInt32(transactionLine.TransactionType))
                                    .AddWithValue("@TransactionLineId", transactionLine.TransactionLineId)
                                    .AddWithValue("@ChildLineId", transactionLine.ChildLineId)
                                End With
                            End If

                        End If

                        Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                            Do While dr.Read
                                ' The flag tells GetObject whether the line is a stocktake; on
                                ' stocktake lines an entry that is not available is removed
                                ' straight after being added, so only available serial numbers
                                ' remain.
                                Dim item As SerialNumberTransactionInfo = SerialNumberTransactionInfo.GetObject(dr, transactionLine.TransactionType = TransactionType.Stocktake)
                                MyBase.Add(item)
                                If transactionLine.TransactionType = TransactionType.Stocktake Then

                                    If Not item.IsAvailable Then
                                        MyBase.Remove(item)
                                    End If

                                End If
                            Loop


                        End Using
                    End Using
                End Using
            End If

            RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Builds one entry per string with lot id 0 and does not touch the database.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal newSerialNumbers As List(Of String))

            RaiseListChangedEvents = False

            For Each serialNumber As String In newSerialNumbers
                Add(SerialNumberTransactionInfo.GetObject(serialNumber, 0))
            Next

            RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' Imports serial numbers from a table. Rows that import are removed from the table, and
        ''' rows that fail stay with the exception text in a new Error column, so afterwards the
        ''' table holds only the failures.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal SerialNumbers As DataTable)

            RaiseListChangedEvents = False

            ' Throws before any row is read if SerialNumber is missing, and before the Error
            ' column is added.
            ValidateDataTable(SerialNumbers)

            'add an error column to the datatable
            Dim ErrorColumn As New DataColumn("Error", GetType(System.String))
            SerialNumbers.Columns.Add(ErrorColumn)

            ' RowIndex moves on only after a failure, because removing a row shifts the next one
            ' into the same index. Example: with rows A, B, C where B fails, A is removed at index
            ' 0, B gets its error at 0 and the index becomes 1, and C is removed at 1, leaving
            ' only B.
            Dim RowIndex As Integer = 0
            Dim SerialNumberString As String

            Using dr As New ExtendedSafeDataReader(SerialNumbers.CreateDataReader())

                Do While dr.Read
                    Try
                        SerialNumberString = dr.ParseString("SerialNumber")
                        ' Blank or whitespace serial numbers are dropped from the table without
                        ' adding an entry.
                        If Not String.IsNullOrWhiteSpace(SerialNumberString) Then
                            Me.Add(SerialNumberTransactionInfo.GetObject(SerialNumberString, 0))
                        End If
                        SerialNumbers.Rows.RemoveAt(RowIndex)
                    Catch ex As System.Exception
                        SerialNumbers.Rows(RowIndex).Item(ErrorColumn) = String.Format("{0}", ex.Message)
                        RowIndex += 1
                    End Try
                Loop

            End Using

            RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' Every string becomes an entry that carries the single LotNumberId held by the
        ''' NewSerialNumbers.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal newSerialNumbers As NewSerialNumbers)
            RaiseListChangedEvents = False

            For Each serialNumber As String In newSerialNumbers.SerialNumbers
                Add(SerialNumberTransactionInfo.GetObject(serialNumber, newSerialNumbers.LotNumberId))
            Next

            RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Loads every serial number belonging to a lot.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal parent As LotNumberTransactionInfo)

            RaiseListChangedEvents = False

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @LotNumberId", "[ic].[SerialNumber]", "LotNumberId")
                    ' A positive SourceId takes precedence over the lot's Id; for example SourceId
                    ' 0 and Id 15 query lot 15, while SourceId 8 queries lot 8.
                    cmd.Parameters.AddWithValue("@LotNumberId", If(parent.SourceId > 0, parent.SourceId, parent.Id))

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            MyBase.Add(SerialNumberTransactionInfo.GetObject(dr, True))
                        Loop
                    End Using
                End Using
            End Using

            RaiseListChangedEvents = True
        End Sub

        Private Overloads Sub Child_Fetch(ByVal serialNumberIds As List(Of Integer))

            RaiseListChangedEvents = False

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' Ids are joined into a quoted list in the SQL text, so ids 3 and 7 give IN
                    ' ('3','7').
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} IN ('{2}')", "[ic].[SerialNumber]", "SerialNumberId", serialNumberIds.ConvertAll(Function(s) s.ToString()).ToDelimeterSeparatedString("','"))
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Add(SerialNumberTransactionInfo.GetObject(dr, True))
                        Loop
                    End Using
                End Using
            End Using

            ' Rules are run on every loaded entry so that broken rules are visible straight after
            ' the fetch.
            For Each item As SerialNumberTransactionInfo In Me
                item.CheckRules()
            Next

            RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' Builds a new list holding one entry per entry of the given list, each made by
        ''' SerialNumberTransactionInfo.GetObject from the source entry.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal serialNumberInfoList As SerialNumberTransactionInfoList)

            RaiseListChangedEvents = False

            For Each serialNumber As SerialNumberTransactionInfo In serialNumberInfoList
                Add(SerialNumberTransactionInfo.GetObject(serialNumber))
            Next

            RaiseListChangedEvents = True

        End Sub

        Private Overloads Sub Child_Fetch(ByVal productId As Integer)

            RaiseListChangedEvents = False

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' Reads seven columns for every serial number whose source product is the
                    ' given one, with no location or transaction filter, and passes False to
                    ' GetObject.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}, {4}, {5}, {6} FROM {7} WHERE {8} = @ProductId", "SerialNumberId", "SourceId", "SerialNumber", "LotNumberId", "IsAvailable", "IsSaved", "TransactionTypeId", "[ic].[SerialNumber]", "SourceProductId")
                    cmd.Parameters.AddWithValue("@ProductId", productId)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            MyBase.Add(SerialNumberTransactionInfo.GetObject(dr, False))
                        Loop
                    End Using
                End Using
            End Using

            RaiseListChangedEvents = True

        End Sub

        Private Overloads Sub Child_Fetch(ByVal component As ITrackingAssemblyComponent)

            RaiseListChangedEvents = False


            RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' Exposes the base class's DeletedList, which holds the entries removed from this list, to
        ''' other types in the assembly.
        ''' </summary>
        Friend Function GetDeletedList() As Csla.Core.MobileList(Of SerialNumberTransactionInfo)
            Return DeletedList
        End Function

        ''' <summary>
        ''' Once emptied, entries removed earlier are no longer in DeletedList, so any later
        ''' processing that walks that list will not see them.
        ''' </summary>
        Friend Sub ClearDeletedList()
            DeletedList.Clear()
        End Sub

#End Region

    End Class

End Namespace
