' Maintains the lines of a customer journal and the offsets that apply each line against existing
' customer transactions. CustomerJournalLineList seeds each new line from the last line of its
' root journal, following the journal's carry-over switches. It also marks later lines dirty after
' an insert or removal so that the save includes them. CustomerOffsetLineList loads the offsets
' for one journal line and customer through a stored procedure, and each CustomerOffsetLine takes
' its currency from the customer's group. Saving goes through a merge procedure that hands back
' new ids, and a nested command re-reads outstanding balance and unrealised gain and loss for all
' offset transactions in a single query.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.SourceLinks
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Transaction

    <Serializable()>
    Public NotInheritable Class CustomerJournalLineList
        Inherits CalvefenBusinessListBase(Of CustomerJournalLineList, CustomerJournalLine)
        Implements ICustomerJournalTransactionLineList

#Region " Overrides "

        ''' <summary>
        ''' After the base removal, every line that moved down to fill the gap is marked dirty, so
        ''' the next save includes it even though only its position changed.
        ''' </summary>
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)

            ' The loop starts at the removed index because earlier lines keep their place.
            ' Removing the last line makes the loop run zero times.
            For i As Integer = index To Count - 1
                If Not Item(i).IsDirty Then Item(i).MarkAsDirty()
            Next

        End Sub

        ''' <summary>
        ''' Works like RemoveItem, but only while RaiseListChangedEvents is on. Child_Fetch switches
        ''' it off, so lines loaded from the database stay clean instead of each load re-dirtying
        ''' every line after it.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, item As CustomerJournalLine)
            MyBase.InsertItem(index, item)

            If RaiseListChangedEvents Then
                For i As Integer = index To Count - 1
                    If Not Me.Item(i).IsDirty Then Me.Item(i).MarkAsDirty()
                Next
            End If

        End Sub

        Protected Overrides Function AddNewCore() As Object

            ' The previous line is captured before Add, so it is the line that was last before the
            ' new one rather than the new line itself.
            Dim li As CustomerJournalLine = CustomerJournalLine.NewObject
            Dim previous As CustomerJournalLine = TryCast(RootParent.Lines.LastOrDefault, CustomerJournalLine)

            Me.Add(li)

            ' Carry-over defaults are applied once the line is in the list. The rule refresh runs
            ' afterwards so the displayed outstanding balance reflects any copied values.
            UpdateNewLineBatchValues(li, previous)
            li.RunLineValidationRefreshRules() ' Update Outstanding Balance for display

            Return li

        End Function

        ''' <summary>
        ''' Nothing is copied for the first line, where there is no previous line, or when there is
        ''' no root journal. CType of Nothing yields Nothing, which the guard then skips.
        ''' </summary>
        Private Sub UpdateNewLineBatchValues(NewLine As CustomerJournalLine, previousLine As CustomerJournalLine)

            Dim journal As CustomerJournal = CType(RootParent, CustomerJournal)

            If Not journal Is Nothing AndAlso Not previousLine Is Nothing Then

                ' Description carry over
                If journal.CopyPreviousLinesDescription Then
                    NewLine.Description = previousLine.Description
                End If

                ' Reference carry over
                If journal.CopyPreviousLinesReference Then
                    NewLine.Reference = previousLine.Reference
                End If

                ' Date carry over
                If journal.CopyPreviousLinesDate Then
                    NewLine.TransactionDate = previousLine.TransactionDate
                End If

                ' This runs after the reference carry-over, so when both switches are on the
                ' incremented value replaces the copied one. It always starts from the previous
                ' line's reference, whether or not CopyPreviousLinesReference is set.
                If journal.IncrementReference Then
                    NewLine.Reference = IncrementReference(previousLine.Reference)
                End If

            End If

        End Sub

        Private Shared Function IncrementReference(Reference As String) As String
            Return Commands.CommonCommands.IncrementReferenceNumber(Reference)
        End Function

        ''' <summary>
        ''' Returns True only for removed lines that already existed in the database. A line added
        ''' and removed before any save has IsNew set and is ignored, and an empty deleted list
        ''' gives False.
        ''' </summary>
        Friend Function ContainsDeleted() As Boolean

            For Each line As CustomerJournalLine In DeletedList
                If Not line.IsNew Then Return True
            Next

            Return False

        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Friend Shared Function NewList() As CustomerJournalLineList
            Return DataPortal.CreateChild(Of CustomerJournalLineList)()
        End Function

        ''' <summary>
        ''' The caller supplies the reader already positioned on the journal line result set.
        ''' Child_Fetch turns each row into one line.
        ''' </summary>
        Friend Shared Function GetList(edr As ExtendedSafeDataReader) As CustomerJournalLineList
            Return DataPortal.FetchChild(Of CustomerJournalLineList)(edr)
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Create()
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader)

            ' Events are switched off so InsertItem skips its dirty marking and no ListChanged
            ' fires per row. The Finally block restores them even if a line fails to load.
            RaiseListChangedEvents = False

            Try
                ' Nested List, CustomerJournalLines for this CustomerJournal 
                With edr
                    Do While .Read
                        Add(CustomerJournalLine.GetObject(edr))
                    Loop
                End With
            Finally
                RaiseListChangedEvents = True
            End Try

        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Casts the CSLA Parent to the journal interface. It is Nothing when the list has no
        ''' parent yet, and CType throws if the parent does not implement
        ''' ICustomerJournalTransaction.
        ''' </summary>
        Public Shadows ReadOnly Property RootParent As ICustomerJournalTransaction Implements ICustomerJournalTransactionLineList.RootParent
            Get
                Return CType(Parent, ICustomerJournalTransaction)
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' One allocation of a customer journal line against an existing customer transaction. The
    ''' amount allocated and the transaction id are the only values it writes back.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CustomerOffsetLine
        Inherits TransactionOffset(Of CustomerOffsetLine)

#Region " Business Methods and Properties "

        ''' <summary>
        ''' The currency is held on the offset itself and is loaded only in Child_Fetch, from the
        ''' customer's group.
        ''' </summary>
        Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of CurrencyDetailInfo) = RegisterProperty(Of CurrencyDetailInfo)(Function(c) c.CurrencyDetails)

        Public Overrides ReadOnly Property CurrencyDetails As CurrencyDetailInfo
            Get
                Return GetProperty(_CurrencyDetailsProperty)
            End Get
        End Property

        Protected Overrides ReadOnly Property PartyType As PartyType
            Get
                Return PartyType.Customer
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' limit object creation to child classes only
        End Sub

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader, CustomerId As Integer) As CustomerOffsetLine
            Return DataPortal.FetchChild(Of CustomerOffsetLine)(edr, CustomerId)
        End Function

#End Region

#Region " Data Access "

        Private Shadows Sub Child_Fetch(edr As ExtendedSafeDataReader, CustomerId As Integer)
            ' The currency is looked up from the customer id before the columns are read, so it is
            ' already set when OnFetch triggers the amount rules.
            LoadProperty(_CurrencyDetailsProperty, CustomerDetailInfo.GetObject(CustomerId).Group.Currency)
            OnFetch(edr)
        End Sub

        Private Sub Child_Insert(parent As CustomerJournalLine)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(parent As CustomerJournalLine)
            OnInsertUpdate(parent)
        End Sub

        Private Sub OnFetch(edr As ExtendedSafeDataReader)
            With edr
                ' The id comes from the offset row, while the transaction columns that follow
                ' describe the customer transaction being offset.
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._IdProperty, .GetInteger("CustomerJournalLineOffsetId"))
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._TransactionIdProperty, .GetInteger("TransactionId"))

                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._AgingDateProperty, .GetDateTime("AgingDate"))
                ' The database Reference column fills TransactionNumber, and ExternalReference
                ' fills Reference.
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._TransactionNumberProperty, .GetString("Reference"))
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._ReferenceProperty, .GetString("ExternalReference"))
                ' Total is signed as debit minus credit in foreign currency. For example, debit
                ' 150 and credit 0 gives 150, while a credit of 40 gives -40.
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._TotalProperty, .GetDecimal("ForeignDebit") - .GetDecimal("ForeignCredit"))
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._OutstandingProperty, .GetDecimal("ForeignOutstanding"))
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._SettlementDiscountProperty, Decimal.Zero)

                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._AmountProperty, .GetDecimal("Amount"))
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._UnRealisedGainProperty, .GetDecimal("UnRealisedGain"))
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._UnRealisedLossProperty, .GetDecimal("UnRealisedLoss"))
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._SourceIdProperty, .GetInteger("SourceId"))

                ' AmountDue copies the Outstanding value loaded on the line above, so this step
                ' must stay after it.
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._AmountDueProperty, Me.Outstanding)
                LoadProperty(TransactionOffset(Of CustomerOffsetLine)._DiscountAmountProperty, Decimal.Zero)

                ' Rules are rechecked only for unposted offsets. Posted offsets keep their stored
                ' values without validation.
                If Not .GetBoolean("IsPosted") Then
                    ValidationRules.CheckRules(TransactionOffset(Of CustomerOffsetLine)._DiscountAmountProperty)
                    ValidationRules.CheckRules(TransactionOffset(Of CustomerOffsetLine)._AmountProperty)
                End If

                ' When the offset is not marked Process, Discount takes SettlementDiscount, which
                ' was loaded as zero above.
                If Not Me.Process Then Me.Discount = Me.SettlementDiscount
            End With
        End Sub

        ''' <summary>
        ''' A single merge procedure serves both insert and update. The id travels as an InputOutput
        ''' parameter so that a new row's id can be read back.
        ''' </summary>
        Private Sub OnInsertUpdate(parent As CustomerJournalLine)

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[mergeCustomerJournalLineOffset]"

                    With cmd.Parameters
                        With .AddWithValue("@CustomerJournalLineOffsetId", Id)
                            .Direction = ParameterDirection.InputOutput
                        End With
                        .AddWithValue("@CustomerJournalLineId", parent.Id)
                        .AddWithValue("@Amount", Me.Amount)
                        .AddWithValue("@TransactionId", Me.TransactionId)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With

                    cmd.ExecuteNonQuery()

                    ' Only a new offset takes the returned id. Existing offsets keep the id they
                    ' were fetched with.
                    If MyBase.IsNew Then
                        LoadProperty(TransactionOffset(Of CustomerOffsetLine)._IdProperty, Convert.ToInt32(cmd.Parameters("@CustomerJournalLineOffsetId").Value))
                    End If
                End Using
            End Using

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Holds the offsets for one customer journal line. It also provides bulk operations to refresh
    ''' their transaction figures and to drop candidates the user left untouched.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CustomerOffsetLineList
        Inherits CalvefenBusinessListBase(Of CustomerOffsetLineList, CustomerOffsetLine)

#Region " Methods "

        Friend Sub RefreshTransactionOutstandingDetails()

            ' Transaction ids are collected as strings and sent in one command, so the database is
            ' queried once for the whole list.
            Dim cmd As New RefreshTransactionOutstandingDetailsCommand(Me.ToList.ConvertAll(Function(obj) obj.TransactionId.ToString))

            cmd = DataPortal.Execute(cmd)

            For Each offset As CustomerOffsetLine In Me
                ' Each offset is matched to its refresh row by TransactionId, and the first match
                ' wins. An offset with no row receives Nothing.
                Dim row As TransactionOffsetRefreshDetailInfo = (From detail As TransactionOffsetRefreshDetailInfo In cmd.RefreshList
                                                                 Where detail.TransactionId = offset.TransactionId
                                                                 Select detail).FirstOrDefault

                offset.RefreshTransactionOutstandingDetails(row)
            Next

        End Sub

        ''' <summary>
        ''' Drops offsets that were neither edited nor marked Process. They are gathered into a
        ''' separate list first, because removing while enumerating Items would break the loop.
        ''' </summary>
        ''' <summary>
        ''' True when any offset is marked to be processed.
        ''' </summary>
        Friend ReadOnly Property OffsetsMarkedForProcess As Boolean
            Get
                ' An empty list gives False.
                Return Me.Any(Function(obj) obj.Process)
            End Get
        End Property

        ''' <summary>
        ''' Unedited offsets not marked Process are removed.
        ''' </summary>
        Friend Sub RemoveUnmodifiedOffsets()
            RaiseListChangedEvents = False
            Try
                Dim removeList As List(Of CustomerOffsetLine) = (From obj As CustomerOffsetLine In Items
                                                                 Where obj.IsDirty = False _
                                                                 AndAlso obj.Process = False).ToList

                removeList.ForEach(Sub(o As CustomerOffsetLine) Me.Remove(o))

                ' Clearing DeletedList stops the save from issuing deletes for the offsets just
                ' removed.
                DeletedList.Clear()
            Finally
                RaiseListChangedEvents = True
            End Try
        End Sub

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Friend Shared Function NewList() As CustomerOffsetLineList
            Return DataPortal.CreateChild(Of CustomerOffsetLineList)()
        End Function

        Friend Shared Function GetList(Id As Integer, PartyId As Integer) As CustomerOffsetLineList
            Return DataPortal.FetchChild(Of CustomerOffsetLineList)(Id, PartyId)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Id is the journal line id and PartyId the customer id. PartyId is passed to every offset
        ''' so it can resolve the customer's currency.
        ''' </summary>
        Private Shadows Sub Child_Fetch(Id As Integer, PartyId As Integer)

            RaiseListChangedEvents = False

            Try
                Using connMgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = connMgr.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[dr].[getCustomerJournalLineOffsets]"

                        cmd.Parameters.AddWithValue("@CustomerJournalLineId", Id)
                        cmd.Parameters.AddWithValue("@CustomerId", PartyId)

                        Using edr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader())
                            With edr
                                Do While .Read
                                    Me.Add(CustomerOffsetLine.GetObject(edr, PartyId))
                                Loop
                            End With
                        End Using
                    End Using
                End Using

            Finally
                RaiseListChangedEvents = True
            End Try
        End Sub

        ''' <summary>
        ''' Each offset is saved through the data portal with the journal line as its parent, so
        ''' OnInsertUpdate can send the line id. List events are suppressed while this runs.
        ''' </summary>
        Public Sub Child_Update(journal As CustomerJournal, line As CustomerJournalLine)
            RaiseListChangedEvents = False
            Try
                For Each offset As CustomerOffsetLine In Me
                    DataPortal.UpdateChild(offset, line)
                Next
            Finally
                RaiseListChangedEvents = True
            End Try
        End Sub

#End Region

#Region " Refresh Command "

        ''' <summary>
        ''' A command object that carries IdList through the data portal and returns RefreshList
        ''' filled from the posted debtor transactions.
        ''' </summary>
        <Serializable()>
        Private Class RefreshTransactionOutstandingDetailsCommand
            Inherits CommandBase

            Private IdList As List(Of String)
            Private _refreshList As New List(Of TransactionOffsetRefreshDetailInfo)

            Public ReadOnly Property RefreshList As List(Of TransactionOffsetRefreshDetailInfo)
                Get
                    Return _refreshList
                End Get
            End Property

            Public Sub New(TransactionIdList As List(Of String))
                IdList = TransactionIdList
            End Sub

            Protected Overrides Sub DataPortal_Execute()
                Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd = cm.Connection.CreateCommand
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = "SELECT * FROM [trn].[PostDR] WHERE TransactionId IN (SELECT ParamValue FROM @Ids)"

                        ' The ids are joined into one comma-separated string, for example 12 and
                        ' 15 become "12,15". This is passed as a [core].[IntParam] table
                        ' parameter, whose ParamValue column the query filters on.
                        cmd.Parameters.AddTableParameter("@Ids", String.Join(",", IdList.ToArray)).TypeName = "[core].[IntParam]"

                        Using edr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                            With edr
                                Do While .Read
                                    ' Each matching row yields unrealised gain, unrealised loss,
                                    ' foreign outstanding and the transaction id.
                                    ' RefreshTransactionOutstandingDetails matches on that id.
                                    _refreshList.Add(New TransactionOffsetRefreshDetailInfo(.GetDecimal("UnRealisedGain"), .GetDecimal("UnRealisedLoss"), .GetDecimal("ForeignOutstanding"), .GetInteger("TransactionId")))
                                Loop
                            End With
                        End Using
                    End Using
                End Using
            End Sub
        End Class

#End Region

    End Class
End Namespace
