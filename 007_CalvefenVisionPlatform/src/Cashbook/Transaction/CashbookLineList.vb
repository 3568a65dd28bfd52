Imports Csla
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Licensing

Namespace Cashbook.Transaction

    ''' <summary>
    ''' Holds the ordered lines of a cashbook transaction: either its top-level lines, or the
    ''' sub-lines of one split line (IsSplitList). When a line's AccountType changes, the list swaps
    ''' in a new line of the matching subclass. New lines take default values from the line before
    ''' them. Lines that move position are marked dirty so their new order is saved.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CashbookLineList
        Inherits CalvefenBusinessListBase(Of CashbookLineList, CashbookLine)
        Implements ICashbookTransactionLineList

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Set only by the Child_Create and Child_Fetch overloads. RootParent and ParentLine rely
        ''' on it: a split list's Parent is a CashbookLineSplit, while any other list's Parent is
        ''' the transaction itself.
        ''' </summary>
        Private _IsSplitList As Boolean

#Region " Overrides "

        ''' <summary>
        ''' Every line after the removed index moves up one place, so each one not already dirty is
        ''' marked dirty and its new position is written on save. Lines before the index are
        ''' untouched.
        ''' </summary>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)

            ' -- update all transaction line batch numbers 
            ' as lines have dropped down in the list they
            ' must be marked as dirty so the database is
            ' updated with the new order
            For iIndex As Integer = index To Me.Count - 1
                If Not Me(iIndex).IsDirty Then DirectCast(Me(iIndex), ITransactionLine).MarkAsDirty()
            Next
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As CashbookLine)
            MyBase.InsertItem(index, item)

            ' Later lines are only marked dirty while list events are raised. Child_Fetch and the
            ' AccountType swap in OnListChanged turn events off, so loading rows or swapping a
            ' line in place does not dirty the lines after it.
            If Me.RaiseListChangedEvents Then

                ' -- update all transaction line batch numbers 
                ' as lines have dropped down in the list they
                ' must be marked as dirty so the database is
                ' updated with the new order
                For iIndex As Integer = index To Me.Count - 1
                    If Not Me(iIndex).IsDirty Then DirectCast(Me(iIndex), ITransactionLine).MarkAsDirty()
                Next

            End If

        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Builds a line of the requested subclass and fills its defaults while it is not yet in
        ''' the list, then adds it and runs its refresh rules. A JC line is built from the current
        ''' last line, which is Nothing on an empty list.
        ''' </summary>
        Public Function AddNew(ByVal type As CashbookTransactionLineType) As CashbookLine

            Dim line As CashbookLine = Nothing
            Select Case type

                Case CashbookTransactionLineType.GL
                    line = CashbookLineGL.NewObject()

                Case CashbookTransactionLineType.DR
                    line = CashbookLineDR.NewObject()

                Case CashbookTransactionLineType.SPLIT
                    line = CashbookLineSplit.NewObject()

                Case CashbookTransactionLineType.CR
                    line = CashbookLineCR.NewObject()

                Case CashbookTransactionLineType.JC
                    line = CashbookLineJC.NewObject(Me.LastOrDefault)

            End Select

            ' Must run before Add, because the split-list group reference rule in
            ' UpdateNewLineBatchValues tests Me.Count = 0 to recognise the first sub-line.
            UpdateNewLineBatchValues(line)
            Me.Add(line)

            line.RunLineValidationRefreshRules()

            Return line
        End Function

#End Region

#Region " Overridable Methods "

        ''' <summary>
        ''' Supplies the line added when a bound list asks for a new row. An empty list gets the
        ''' license default: DR when debtor ledger maintenance is licensed, else CR when creditor
        ''' ledger maintenance is, else GL. Otherwise the new line repeats the last line's type; for
        ''' example, after a CR line another CR line is added.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object

            If Me.Count = 0 Then

                If LicenseRights.ModuleRights.HasDebtorLedgerMaintenance Then
                    Return Me.AddNew(CashbookTransactionLineType.DR)

                ElseIf LicenseRights.ModuleRights.HasCreditorLedgerMaintenance Then
                    Return Me.AddNew(CashbookTransactionLineType.CR)

                Else
                    Return Me.AddNew(CashbookTransactionLineType.GL)

                End If
            End If

            ' A last line of type SPLIT is not repeated. The new line falls back to the same
            ' license default as an empty list, and inside a split list this case throws instead.
            Select Case Me.Last.AccountType

                Case CashbookTransactionLineType.SPLIT
                    ' -- cannot add a split line in a split list
                    If Me.IsSplitList Then
                        Throw New InvalidOperationException("Unable to create cashbook split line within a split line.")
                    End If

                    If LicenseRights.ModuleRights.HasDebtorLedgerMaintenance Then
                        Return Me.AddNew(CashbookTransactionLineType.DR)

                    ElseIf LicenseRights.ModuleRights.HasCreditorLedgerMaintenance Then
                        Return Me.AddNew(CashbookTransactionLineType.CR)

                    Else
                        Return Me.AddNew(CashbookTransactionLineType.GL)

                    End If

                Case Else
                    Return Me.AddNew(Me.Last.AccountType)

            End Select

        End Function

#End Region

        ''' <summary>
        ''' Fills a new line's group reference, date, description and reference from the line the
        ''' user would see as previous, following the cashbook's copy and increment flags.
        ''' previousLineAdded overrides the search. A non-blank description or reference on
        ''' cashbookTemplateLine stops that field being copied; with no template line the ?. yields
        ''' Nothing, which counts as blank.
        ''' </summary>
        Protected Friend Sub UpdateNewLineBatchValues(ByVal NewLine As CashbookLine, Optional previousLineAdded As CashbookLine = Nothing, Optional cashbookTemplateLine As CashbookTemplateLine = Nothing)

            Dim cashbook As Cashbook = DirectCast(Me.RootParent, Cashbook)
            Dim line As CashbookLine = TryCast(Me.ParentLine, CashbookLine)

            ' Search order for the previous line: first the last sub-line of the parent split
            ' line. Next, the top-level line before the parent split line, or that line's last
            ' sub-line if it is itself a split. Next, nothing when the only top-level line is a
            ' split. Otherwise, the last top-level line, stepping into its last sub-line if it is
            ' a split with sub-lines. For example, with top-level lines GL and SPLIT(a, b), a new
            ' top-level line copies from b.
            Dim lastLineAdded As CashbookLine = Nothing
            If previousLineAdded IsNot Nothing Then
                lastLineAdded = previousLineAdded
            Else ' if the new line is to be added to the split lines
                If line IsNot Nothing AndAlso (TryCast(line.SplitLines, CashbookLineList)) IsNot Nothing AndAlso line.SplitLines.Count > 0 Then
                    lastLineAdded = CType(line.SplitLines, CashbookLineList).Last
                ElseIf line IsNot Nothing AndAlso cashbook.Lines.IndexOf(line) > 0 Then
                    If cashbook.Lines.Item(cashbook.Lines.IndexOf(line) - 1).AccountType = CashbookTransactionLineType.SPLIT Then
                        lastLineAdded = (TryCast(cashbook.Lines.Item(cashbook.Lines.IndexOf(line) - 1).SplitLines, CashbookLineList)).LastOrDefault
                    Else
                        lastLineAdded = cashbook.Lines.Item(cashbook.Lines.IndexOf(line) - 1)
                    End If
                ElseIf cashbook.Lines.LastOrDefault IsNot Nothing AndAlso cashbook.Lines.LastOrDefault.AccountType = CashbookTransactionLineType.SPLIT And cashbook.Lines.Count = 1 Then
                    lastLineAdded = Nothing
                Else
                    lastLineAdded = cashbook.Lines.LastOrDefault
                    If lastLineAdded IsNot Nothing AndAlso lastLineAdded.AccountType = CashbookTransactionLineType.SPLIT AndAlso lastLineAdded.SplitLines.Count > 0 Then
                        lastLineAdded = DirectCast(lastLineAdded.SplitLines, CashbookLineList).LastOrDefault
                    End If
                End If
            End If

            ' Top-level lines always take the transaction's default group reference. In a split
            ' list only the first sub-line does, since Me.Count is checked before the new line is
            ' added.
            If (IsSplitList AndAlso Me.Count = 0) OrElse IsSplitList = False Then
                If NewLine.CanWriteProperty("GroupReference") Then
                    NewLine.GroupReference = Me.RootParent.DefaultGroupReference
                End If
            End If

            ' The date copy applies to every line type, including SPLIT lines, which the
            ' description and reference copies below exclude.
            If lastLineAdded IsNot Nothing AndAlso cashbook.CopyPreviousLinesDate AndAlso NewLine.CanWriteProperty("TransactionDate") Then
                NewLine.TransactionDate = lastLineAdded.TransactionDate
            End If

            If lastLineAdded IsNot Nothing AndAlso cashbook.CopyPreviousLinesDescription AndAlso Not NewLine.AccountType = CashbookTransactionLineType.SPLIT Then
                If String.IsNullOrWhiteSpace(cashbookTemplateLine?.Description) Then
                    NewLine.Description = lastLineAdded.Description
                End If
            End If

            If lastLineAdded IsNot Nothing AndAlso cashbook.CopyPreviousLinesReference AndAlso Not NewLine.AccountType = CashbookTransactionLineType.SPLIT Then
                If String.IsNullOrWhiteSpace(cashbookTemplateLine?.Reference) Then
                    NewLine.Reference = lastLineAdded.Reference
                End If
            End If

            ' When both CopyPreviousLinesReference and IncrementReference are on, this runs second
            ' and its incremented value replaces the plain copy. The increment itself is done by
            ' CommonCommands.IncrementReferenceNumber.
            If lastLineAdded IsNot Nothing AndAlso cashbook.IncrementReference AndAlso Not NewLine.AccountType = CashbookTransactionLineType.SPLIT Then
                If String.IsNullOrWhiteSpace(cashbookTemplateLine?.Reference) Then
                    NewLine.Reference = CashbookLineList.IncrementReference(lastLineAdded.Reference)
                End If
            End If

        End Sub

        Private Shared Function IncrementReference(ByVal Reference As String) As String
            Return CommonCommands.IncrementReferenceNumber(Reference)
        End Function

        ''' <summary>
        ''' Changing a line's AccountType replaces that line with a new object of the matching
        ''' subclass at the same index, built from the old line through NewObject(previousLine).
        ''' Events are suppressed during the swap so RemoveAt and InsertItem do not re-enter this
        ''' handler. The Finally block restores them even when the swap throws.
        ''' </summary>
        Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)

            If Me.RaiseListChangedEvents Then MyBase.OnListChanged(e)

            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged Then

                If e.PropertyDescriptor IsNot Nothing Then

                    If e.PropertyDescriptor.Name = "AccountType" Then
                        Dim line As CashbookLine = Nothing
                        Me.RaiseListChangedEvents = False
                        Try
                            Dim previousLine As ICashbookTransactionLine = Me.Item(e.NewIndex)
                            ' The old object already reports the new AccountType here, so its
                            ' value picks the subclass. previousLine keeps a reference to that
                            ' object after RemoveAt.
                            Select Case Me.Item(e.NewIndex).AccountType

                                Case CashbookTransactionLineType.GL
                                    Me.RemoveAt(e.NewIndex)
                                    line = CashbookLineGL.NewObject(previousLine)

                                Case CashbookTransactionLineType.DR
                                    Me.RemoveAt(e.NewIndex)
                                    line = CashbookLineDR.NewObject(previousLine)

                                Case CashbookTransactionLineType.CR
                                    Me.RemoveAt(e.NewIndex)
                                    line = CashbookLineCR.NewObject(previousLine)

                                Case CashbookTransactionLineType.JC
                                    Me.RemoveAt(e.NewIndex)
                                    line = CashbookLineJC.NewObject(previousLine)

                                ' A split line's defaults go to its first sub-line, SplitLines(0),
                                ' through this top-level list. Because this list is not a split
                                ' list, that sub-line always receives the transaction's default
                                ' group reference.
                                Case CashbookTransactionLineType.SPLIT
                                    If Me.IsSplitList Then
                                        Throw New InvalidOperationException("Unable to create cashbook split line in a split line.")
                                    Else
                                        Me.RemoveAt(e.NewIndex)
                                        line = CashbookLineSplit.NewObject(previousLine)
                                        Me.UpdateNewLineBatchValues(TryCast(line.SplitLines(0), CashbookLine))
                                    End If

                            End Select

                            ' Lines without sub-lines get their own defaults here; a split line
                            ' was handled through its first sub-line above. The defaults are
                            ' filled after RemoveAt, so the previous-line search sees the list
                            ' without the replaced line.
                            If line.SplitLines Is Nothing Then
                                Me.UpdateNewLineBatchValues(line)
                            End If

                            ' InsertItem is called directly with events off, so it skips marking
                            ' later lines dirty. The swap leaves the line count and order
                            ' unchanged.
                            Me.InsertItem(e.NewIndex, line)

                            line.RunLineValidationRefreshRules()

                        Finally
                            Me.RaiseListChangedEvents = True
                        End Try
                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' True only when a removed line had already been saved (not IsNew). Lines added and
        ''' removed before a save do not count.
        ''' </summary>
        Friend Function ContainsDeleted() As Boolean
            For Each line In Me.DeletedList
                If Not line.IsNew Then Return True
            Next
            Return False
        End Function

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function NewList() As CashbookLineList
            Return DataPortal.CreateChild(Of CashbookLineList)(False)
        End Function

        ''' <summary>
        ''' Creates a split list, which Child_Create seeds with a single DR sub-line. A list from
        ''' NewList starts empty.
        ''' </summary>
        Friend Shared Function NewSplitList() As CashbookLineList
            Return DataPortal.CreateChild(Of CashbookLineList)(True)
        End Function

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As CashbookLineList
            Return DataPortal.FetchChild(Of CashbookLineList)(edr)
        End Function

        ''' <summary>
        ''' Builds a new list from template lines, giving each copied line transactionDate. The
        ''' IsSplitList flag is taken from the template list.
        ''' </summary>
        Friend Shared Function GetList(ByVal templateLines As ICashbookLineList, ByVal transactionDate As Date) As CashbookLineList
            Return DataPortal.CreateChild(Of CashbookLineList)(templateLines, transactionDate)
        End Function

        ''' <summary>
        ''' Loads the sub-lines of one split line from the database by its Id, and the result is
        ''' flagged as a split list.
        ''' </summary>
        Friend Shared Function GetSplitList(ByVal Id As Integer) As CashbookLineList
            Return DataPortal.FetchChild(Of CashbookLineList)(Id)
        End Function

        Friend Shared Function GetSplitList(ByVal templateSplitList As ICashbookLineList, ByVal transactionDate As Date) As CashbookLineList
            Return DataPortal.CreateChild(Of CashbookLineList)(templateSplitList, transactionDate)
        End Function


        Private Sub Child_Create(ByVal IsSplitList As Boolean)
            ' create a empty DR line 
            Me._IsSplitList = IsSplitList
            If IsSplitList Then
                Me.Add(CashbookLineDR.NewObject)
            End If
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(ByVal templateLines As ICashbookLineList, ByVal transactionDate As Date)

            Me._IsSplitList = templateLines.IsSplitList
            ' Each template line becomes a new line of the same type through GetObject. A type not
            ' listed here is skipped.
            For Each originalLine As ICashbookLine In templateLines
                Select Case originalLine.AccountType
                    Case CashbookTransactionLineType.CR
                        Me.Add(CashbookLineCR.GetObject(originalLine, transactionDate))

                    Case CashbookTransactionLineType.DR
                        Me.Add(CashbookLineDR.GetObject(originalLine, transactionDate))

                    Case CashbookTransactionLineType.GL
                        Me.Add(CashbookLineGL.GetObject(originalLine, transactionDate))

                    Case CashbookTransactionLineType.JC
                        Me.Add(CashbookLineJC.GetObject(originalLine, transactionDate))

                    Case CashbookTransactionLineType.SPLIT
                        Me.Add(CashbookLineSplit.GetObject(originalLine, transactionDate))

                End Select
            Next
            MyBase.Child_Create()

        End Sub

        ''' <summary>
        ''' Reads every remaining row of a reader already positioned on the transaction's lines. The
        ''' first nonzero key column decides the subclass, checked in the order AccountId,
        ''' CustomerId, SupplierId, JobId, so a row with both AccountId and CustomerId becomes a GL
        ''' line. A row with none of these becomes a split line only when its SplitLineId is 0; any
        ''' other row is skipped.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With Me
                ' Events are off while loading so InsertItem does not mark loaded lines dirty. The
                ' Finally block turns them back on.
                .RaiseListChangedEvents = False
                Try
                    Me._IsSplitList = False

                    With edr
                        While .Read
                            If .GetInteger("AccountId") > 0 Then
                                Me.Add(CashbookLineGL.GetObject(edr))

                            ElseIf .GetInteger("CustomerId") > 0 Then
                                Me.Add(CashbookLineDR.GetObject(edr))

                            ElseIf .GetInteger("SupplierId") > 0 Then
                                Me.Add(CashbookLineCR.GetObject(edr))

                            ElseIf .GetInteger("JobId") > 0 Then
                                Me.Add(CashbookLineJC.GetObject(edr))

                            ElseIf .GetInteger("SplitLineId") = 0 Then
                                Me.Add(CashbookLineSplit.GetObject(edr))

                            End If
                        End While
                    End With

                Finally
                    .RaiseListChangedEvents = True
                End Try
            End With
        End Sub

        ''' <summary>
        ''' Reads the sub-lines of split line Id through the [cb].[getCashbookSplitLine] procedure.
        ''' Each row must carry an account, customer, supplier or job id; a row with none of these
        ''' throws InvalidOperationException partway through loading.
        ''' </summary>
        Private Sub Child_Fetch(ByVal Id As Integer)
            With Me
                .RaiseListChangedEvents = False
                Try
                    Me._IsSplitList = True

                    Using connMgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                        Using cmd = connMgr.Connection.CreateCommand

                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandText = "[cb].[getCashbookSplitLine]"

                            cmd.Parameters.AddWithValue("@SplitLineId", Id)

                            Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                                With edr
                                    While .Read
                                        If .GetInteger("AccountId") > 0 Then
                                            Me.Add(CashbookLineGL.GetObject(edr))
                                        ElseIf .GetInteger("CustomerId") > 0 Then
                                            Me.Add(CashbookLineDR.GetObject(edr))
                                        ElseIf .GetInteger("SupplierId") > 0 Then
                                            Me.Add(CashbookLineCR.GetObject(edr))
                                        ElseIf .GetInteger("JobId") > 0 Then
                                            Me.Add(CashbookLineJC.GetObject(edr))
                                        Else
                                            Throw New InvalidOperationException("Unable to create cashbook line, unknown type.")
                                        End If
                                    End While
                                End With
                            End Using

                        End Using
                    End Using

                Finally
                    .RaiseListChangedEvents = True
                End Try
            End With
        End Sub

#End Region

        ''' <summary>
        ''' For a split list the Parent is the owning CashbookLineSplit, and the transaction is
        ''' taken from that line's RootParent. For any other list the Parent is the transaction
        ''' itself.
        ''' </summary>
        Public ReadOnly Property RootParent As ICashbookTransaction Implements ICashbookTransactionLineList.RootParent
            Get
                If IsSplitList Then
                    Return DirectCast(DirectCast(Me.Parent, CashbookLineSplit).RootParent, ICashbookTransaction)
                End If
                Return DirectCast(Me.Parent, ICashbookTransaction)
            End Get
        End Property

        ''' <summary>
        ''' Nothing for a top-level list. For a split list it is the split line that owns the list,
        ''' which UpdateNewLineBatchValues uses to find the previous line.
        ''' </summary>
        Public ReadOnly Property ParentLine As ICashbookTransactionLine Implements ICashbookTransactionLineList.ParentLine
            Get
                If IsSplitList Then
                    Return DirectCast(Me.Parent, ICashbookTransactionLine)
                End If
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property IsSplitList As Boolean Implements ICashbookTransactionLineList.IsSplitList
            Get
                Return _IsSplitList
            End Get
        End Property

    End Class


End Namespace
