' Keeps the ordered lines of one timesheet batch, each line being either a JC or an SV timesheet
' line subclass. Inserting or removing a line marks the lines after it dirty so they are saved
' again in their new positions. AddNew and AddNewCore choose the line type, build the line from
' the last line and the root timesheet, and then copy batch defaults from the line before it. When
' a line's AccountType changes, OnListChanged replaces that line with a new object of the matching
' subclass. Child_Fetch fills the list from a data reader while list events are switched off.
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Licensing
Imports Csla

Namespace JobCosting.Transaction

    <Serializable()> Public NotInheritable Class TimesheetLineList
        Inherits CalvefenBusinessListBase(Of TimesheetLineList, TimesheetLine)
        Implements ITimesheetLineList

#Region " Properties "

        ''' <summary>
        ''' This public auto-property is the backing store for the private LedgerOrigin property
        ''' below.
        ''' </summary>
        Public Property _LedgerOriginProperty As TimesheetLineType

        Private Property LedgerOrigin As TimesheetLineType
            Get
                Return _LedgerOriginProperty
            End Get
            Set(value As TimesheetLineType)
                _LedgerOriginProperty = value
            End Set
        End Property

#End Region 'Properties

#Region " Business Methods "

        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)

            ' Make sure lines are renumbered
            For i = index To Count - 1
                If Not Me(i).IsDirty Then DirectCast(Me(i), ITransactionLine).MarkAsDirty()
            Next
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As TimesheetLine)
            MyBase.InsertItem(index, item)

            ' Make sure lines are renumbered
            If Me.RaiseListChangedEvents Then
                For i = index To Count - 1
                    If Not Me(i).IsDirty Then DirectCast(Me(i), ITransactionLine).MarkAsDirty()
                Next
            End If
        End Sub

        Public Overloads Function AddNew(type As TimesheetLineType) As TimesheetLine Implements ITimesheetLineList.AddNew
            Dim newLine As TimesheetLine = Nothing

            Select Case type
                Case TimesheetLineType.JC
                    ' Receives the current last line, or Nothing when the list is empty, together
                    ' with the root timesheet.
                    newLine = JCTimesheetLine.GetObject(Me.LastOrDefault, Me.RootParent)
                Case TimesheetLineType.SV
                    newLine = SVTimesheetLine.GetObject(Me.LastOrDefault, Me.RootParent)
            End Select

            Me.Add(newLine)
            ' This must run after Add, because the previous line is taken as the line before the
            ' new line in the batch.
            UpdateNewLineBatchValues(newLine, True)

            ' Ensure Control is notified if subscribing control
            If Not Me.RaiseListChangedEvents Then
                ' Add raises no ItemAdded notification while events are suppressed, so one is
                ' passed to OnListChanged here for the new last index.
                Me.OnListChanged(New ListChangedEventArgs(ListChangedType.ItemAdded, Me.Count - 1))
            End If

            newLine.RunLineValidationRefreshRules()
            Return newLine
        End Function

        Protected Overrides Function AddNewCore() As Object
            If Me.Count = 0 Then
                ' Any nonzero LedgerOrigin counts as true and fixes the type of the first line.
                ' Otherwise the job-ledger licence right chooses between JC and SV.
                If Me.LedgerOrigin Then
                    Return Me.AddNew(Me.LedgerOrigin)
                Else
                    If LicenseRights.ModuleRights.HasJobLedgerMaintenance Then
                        Return Me.AddNew(TimesheetLineType.JC)
                    Else
                        Return Me.AddNew(TimesheetLineType.SV)

                    End If
                End If
            Else
                ' In a list that already has lines, a new line takes the AccountType of the last
                ' line.
                Return Me.AddNew(Me.Last.AccountType)
            End If

        End Function

        Protected Overrides Sub OnListChanged(e As ListChangedEventArgs)
            If Me.RaiseListChangedEvents Then MyBase.OnListChanged(e)

            ' If a type is changed to an incompatible type - swap out line to new type
            If e.ListChangedType = ListChangedType.ItemChanged AndAlso
               e.PropertyDescriptor IsNot Nothing AndAlso
               e.PropertyDescriptor.Name = "AccountType" Then

                ' The current setting is saved so that the Finally block restores it even if the
                ' line swap throws.
                Dim raiseEvents As Boolean = Me.RaiseListChangedEvents

                Try
                    Me.RaiseListChangedEvents = False

                    'Remove original line and insert new line with correct type
                    Dim oldLine As TimesheetLine = Me(e.NewIndex)

                    ' The type is read after the change, so the line is rebuilt as the subclass
                    ' that matches its new AccountType, using the old line as its source.
                    Select Case Me(e.NewIndex).AccountType
                        Case TimesheetLineType.JC
                            Me.RemoveAt(e.NewIndex)
                            InsertItem(e.NewIndex, JCTimesheetLine.GetObject(oldLine, RootParent))
                        Case TimesheetLineType.SV
                            Me.RemoveAt(e.NewIndex)
                            InsertItem(e.NewIndex, SVTimesheetLine.GetObject(oldLine, RootParent))
                    End Select

                    ' FreshLine is False here, so account and technician details are not copied
                    ' from the line before. Dates and reference are still applied, as for a new
                    ' line.
                    UpdateNewLineBatchValues(Me(e.NewIndex), False)
                    Me(e.NewIndex).RunLineValidationRefreshRules()
                Finally
                    Me.RaiseListChangedEvents = raiseEvents

                End Try
            End If
        End Sub

        ''' <summary>
        ''' The previous line is the line before the one being updated. For the first line there is
        ''' no previous line, and the new line keeps only DefaultReference.
        ''' </summary>
        Private Sub UpdateNewLineBatchValues(NewLine As TimesheetLine, FreshLine As Boolean)
            Dim batch As Timesheet = RootParent
            ' IndexOf minus one gives the line before. ElementAtOrDefault returns Nothing at index
            ' -1 (first line) and at -2 (a line not found), so those lines skip the copying below.
            Dim previousLine As TimesheetLine = batch.Lines.ElementAtOrDefault(batch.Lines.IndexOf(NewLine) - 1)

            'Verify that a global reference variable has batch header value
            NewLine.Reference = Me.RootParent.DefaultReference
            If previousLine IsNot Nothing Then
                'Update lines reference and account values
                If batch.CopyPreviousLinesAccount Then
                    ' Account and technician details are copied only onto newly added lines, so a
                    ' line replaced after a type change keeps the values it already had.
                    If FreshLine Then
                        NewLine.Account = previousLine.Account
                    End If
                End If

                If batch.CopyPreviousLinesTechnician Then
                    If FreshLine Then
                        NewLine.Staff = previousLine.Staff
                        NewLine.Description = previousLine.Description
                        NewLine.LabourRate = previousLine.LabourRate
                        NewLine.LabourType = previousLine.LabourType
                    End If
                End If

                If batch.CopyPreviousLinesDate Then
                    NewLine.StartDateTime = previousLine.StartDateTime
                    NewLine.EndDateTime = previousLine.EndDateTime
                End If
                If batch.CopyPreviousLinesReference Then
                    NewLine.Reference = previousLine.Reference
                Else
                    NewLine.Reference = batch.DefaultReference
                End If

            End If

        End Sub

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Friend Shared Function NewList() As TimesheetLineList
            Return DataPortal.CreateChild(Of TimesheetLineList)()
        End Function

        Friend Shared Function GetList(edr As Core.Data.ExtendedSafeDataReader) As TimesheetLineList
            Return DataPortal.FetchChild(Of TimesheetLineList)(edr)
        End Function

        Private Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)
            ' Events stay off while rows are read, so adding lines raises no notifications and
            ' does not mark neighbours dirty. Rows whose TimeSheetLineTypeId is neither JC nor SV
            ' are skipped.
            Me.RaiseListChangedEvents = False
            While edr.Read()
                Select Case edr.GetEnum(Of TimesheetLineType)("TimeSheetLineTypeId")
                    Case TimesheetLineType.JC
                        Me.Add(JCTimesheetLine.GetObject(edr))
                    Case TimesheetLineType.SV
                        Me.Add(SVTimesheetLine.GetObject(edr))
                End Select
            End While
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property RootParent As ITimesheetTransaction Implements ITimesheetLineList.RootParent
            Get
                ' The parent list owner is treated as the timesheet transaction, and AddNew and
                ' the batch-value copying rely on this cast.
                Return DirectCast(Me.Parent, ITimesheetTransaction)
            End Get
        End Property

#End Region

    End Class


End Namespace
