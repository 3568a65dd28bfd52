' Holds the ordered lines of a standing journal, filling them from a reader, setting defaults on
' lines added through AddNewCore and checking that the totals balance. Because each line saves its
' list position as LineNo, inserting or removing a line marks every other clean line dirty so the
' whole list is saved again with its new numbering.
Option Explicit On
Option Strict On

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace GeneralLedger.Transaction

<Serializable()>
Public NotInheritable Class StandingJournalLineList
    Inherits CalvefenBusinessListBase(Of StandingJournalLineList, StandingJournalLine)
    Implements IJournalLineList

#Region " Methods "

    ''' <summary>
    ''' Removing a line shifts the LineNo of each later line, so all remaining clean lines are
    ''' marked dirty to have their new numbers saved.
    ''' </summary>
    Protected Overrides Sub RemoveItem(index As Integer)
        MyBase.RemoveItem(index)
        Me.ToList.ForEach(Sub(obj)
                              If Not obj.IsDirty Then CType(obj, ITransactionLine).MarkAsDirty()
                          End Sub)
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As StandingJournalLine)
        MyBase.InsertItem(index, item)
        ' This is skipped while RaiseListChangedEvents is False, as during Child_Fetch, so freshly
        ' loaded lines stay clean.
        If RaiseListChangedEvents Then
            Me.ToList.ForEach(Sub(obj)
                                  If Not obj.IsDirty Then CType(obj, ITransactionLine).MarkAsDirty()
                              End Sub)
        End If
    End Sub

    Protected Overrides Function AddNewCore() As Object

        Dim newLine As StandingJournalLine = StandingJournalLine.NewObject()

        ' The last existing line is captured before the new line is added, so the copied defaults
        ' come from the line above it.
        Dim previousLine As StandingJournalLine = TryCast(RootParent.Lines.LastOrDefault, StandingJournalLine)

        Me.Add(newLine)

        UpdateNewLineBatchValues(newLine, previousLine)

        ' The rules are re-run after the defaults are set, because the project, analysis-code and
        ' account rules read the parent journal, which the line only reaches once added.
        newLine.RunLineValidationRefreshRules()

        Return newLine

    End Function

    Private Sub UpdateNewLineBatchValues(ByVal NewLine As StandingJournalLine, ByVal previousLine As StandingJournalLine)

        Dim parent As StandingJournal = CType(Me.RootParent, StandingJournal)

        'Populate our detail defaults
        If parent.Defaults.GL.ProjectLevel = Enumerations.TransactionLevelMethod.ByHeader Then
            NewLine.Project = parent.Project
        End If

        If parent.Defaults.GL.AnalysisCodeLevel = Enumerations.TransactionLevelMethod.ByHeader Then
            NewLine.AnalysisCode = parent.AnalysisCode
        End If

        If parent IsNot Nothing AndAlso previousLine IsNot Nothing Then

            If parent.CopyPreviousLinesDescription Then NewLine.Description = previousLine.Description
            If parent.CopyPreviousLinesReference Then NewLine.Reference = previousLine.Reference
            ' The increment runs after the plain copy, so when both flags are on, the incremented
            ' reference is the one kept.
            If parent.IncrementReference Then NewLine.Reference = IncrementReference(previousLine.Reference)

        End If

    End Sub

    Private Shared Function IncrementReference(ByVal Reference As String) As String

        Return Commands.CommonCommands.IncrementReferenceNumber(Reference)

    End Function

    ''' <summary>
    ''' Indicates if the (credit and debit amounts) are balanced on the immediate child list of <see cref="StandingJournalLine" /> objects.
    ''' </summary>
    Public Function IsBalanced() As Boolean
        Dim sumCredit As Decimal = (From p In Me Select p.Credit).Sum
        Dim sumDebit As Decimal = (From p In Me Select p.Debit).Sum
        ' Balanced means equal totals that are not both zero: credits of 100 against debits of 100
        ' gives True, while an empty or all-zero list gives False, and so does 100 against 90.
        Return (sumCredit = sumDebit) AndAlso (0 <> sumCredit OrElse 0 <> sumDebit)
    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
        'require use of factory method
    End Sub

    Friend Shared Function NewList() As StandingJournalLineList
        Return DataPortal.CreateChild(Of StandingJournalLineList)()
    End Function

    Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As StandingJournalLineList
        Return DataPortal.FetchChild(Of StandingJournalLineList)(edr)
    End Function


#End Region

#Region " Data Access "

    ''' <summary>
    ''' Loads a <see cref="StandingJournalLineList" /> object from the current <see cref="ExtendedSafeDataReader" /> foward only cursor.
    ''' </summary>
    ''' <param name="edr">The current <see cref="ExtendedSafeDataReader" /> foward only cursor.</param>    
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        ' List-changed events are switched off while loading so that InsertItem does not mark
        ' fetched lines dirty, then switched back on.
        Me.RaiseListChangedEvents = False

        While edr.Read
            Me.Add(StandingJournalLine.GetObject(edr))
        End While

        Me.RaiseListChangedEvents = True

    End Sub

#End Region

    ''' <summary>
    ''' The lines' validation rules reach the journal's GL defaults and date through this cast of
    ''' the list's Parent.
    ''' </summary>
    Public ReadOnly Property RootParent() As IJournalTransaction Implements IJournalLineList.RootParent
        Get
            Return CType(Me.Parent, IJournalTransaction)
        End Get
    End Property

End Class

End Namespace
