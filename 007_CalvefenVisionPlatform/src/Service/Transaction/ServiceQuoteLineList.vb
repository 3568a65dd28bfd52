' Holds the editable lines of a service quote as a child list, building each line as one of three
' line-type subclasses and replacing a line with a new subclass instance when its LineType
' property changes. Adding, inserting and removing are refused once the parent quote is processed,
' unless it was last saved as Pending. After an insert or removal, the lines that shift position
' are marked dirty so they are renumbered. Fetching reads one reader row per line with list-change
' events switched off. A second class offers two permission checks keyed on its own type name.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Service.Transaction

  <Serializable()>
  Public NotInheritable Class ServiceQuoteLineList
    Inherits CalvefenBusinessListBase(Of ServiceQuoteLineList, ServiceQuoteLine)

#Region "Parent"

    ''' <summary>
    ''' Nothing when the list has no parent or the parent is not a ServiceQuote.
    ''' </summary>
    Public ReadOnly Property RootParent() As ServiceQuote
      Get
        Return TryCast(Parent, ServiceQuote)
      End Get
    End Property

#End Region

#Region "Overrides"

    Protected Overrides Sub RemoveItem(index As Integer)

      ' With no ServiceQuote parent, both null-propagating operands are Nothing, the condition
      ' evaluates to Nothing, and If treats that as false, so the change is allowed.
      If RootParent?.IsProcessed AndAlso RootParent?.ServiceQuoteStatusOriginal <> ServiceQuoteStatus.Pending Then
        Throw New NotSupportedException("Can only delete lines from a Service Quote last saved as pending or unprocessed")
      End If

      MyBase.RemoveItem(index)

      ' Renumber lines
      For lineNum As Integer = index To Count - 1
        ' Lines that are already dirty are skipped. For example, removing index 2 from five lines
        ' marks the lines now at 2 and 3.
        If Not Me(lineNum).IsDirty Then
          DirectCast(Me(lineNum), ITransactionLine).MarkAsDirty()
        End If
      Next

    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As ServiceQuoteLine)

      If RootParent?.IsProcessed AndAlso RootParent?.ServiceQuoteStatusOriginal <> ServiceQuoteStatus.Pending Then
        Throw New NotSupportedException("Can only add lines to a Service Quote last saved as pending or unprocessed")
      End If

      MyBase.InsertItem(index, item)

      'Renumber lines
      If RaiseListChangedEvents Then
        ' This is skipped while events are off, which is the case during fetch and during a
        ' LineType swap.
        For lineNum As Integer = index To Count - 1
          If Not Me(lineNum).IsDirty Then
            DirectCast(Me(lineNum), ITransactionLine).MarkAsDirty()
          End If
        Next
      End If

    End Sub

    ''' <summary>
    ''' A new line takes the type of the current last line, or LB when the list is empty.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
      If Count = 0 Then
        Return AddNew(ServiceLineType.LB)
      Else
        Return AddNew(Me.Last.LineType)
      End If
    End Function

#End Region

    Public Function AddNew(ByVal type As ServiceLineType) As IServiceQuoteLine

      If RootParent?.IsProcessed AndAlso RootParent?.ServiceQuoteStatusOriginal <> ServiceQuoteStatus.Pending Then
        Throw New NotSupportedException("Can only add lines to a Service Quote last saved as pending or unprocessed")
      End If

      Dim objResult As ServiceQuoteLine = Nothing

      Select Case type
        Case ServiceLineType.LB
          ' Each factory receives the current last line, or Nothing when the list is empty.
          objResult = LBServiceQuoteLine.GetObject(Me.LastOrDefault)

        Case ServiceLineType.IC
          objResult = ICServiceQuoteLine.GetObject(Me.LastOrDefault)

        Case ServiceLineType.GL
          objResult = GLServiceQuoteLine.GetObject(Me.LastOrDefault)

      End Select

      Add(objResult)

      If RaiseListChangedEvents = False Then
        OnListChanged(New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemAdded, Count - 1))
      End If

      ' Run line validation rules
      objResult.RunLineValidationRefreshRules()
      Return objResult

    End Function

#Region "Utilities"

    ''' <summary>
    ''' The base notification is suppressed with events, but the LineType swap below runs either
    ''' way.
    ''' </summary>
    Protected Overrides Sub OnListChanged(e As System.ComponentModel.ListChangedEventArgs)

      If RaiseListChangedEvents Then
        MyBase.OnListChanged(e)
      End If

      If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged AndAlso e.PropertyDescriptor IsNot Nothing Then
        If e.PropertyDescriptor.Name = "LineType" Then
          ' The local copy shadows the property. Saving and restoring it lets the swap remove and
          ' insert lines without raising notifications or triggering renumbering.
          Dim RaiseListChangedEvents = Me.RaiseListChangedEvents
          Try
            Me.RaiseListChangedEvents = False

            ' The original line is held before removal so the replacement of the newly chosen type
            ' can be built from it.
            Dim objQuoteLineSource As ServiceQuoteLine = Me(e.NewIndex)
            Select Case Me(e.NewIndex).LineType
              Case ServiceLineType.LB
                RemoveAt(e.NewIndex)
                InsertItem(e.NewIndex, LBServiceQuoteLine.GetObject(objQuoteLineSource))

              Case ServiceLineType.IC
                RemoveAt(e.NewIndex)
                InsertItem(e.NewIndex, ICServiceQuoteLine.GetObject(objQuoteLineSource))

              Case ServiceLineType.GL
                RemoveAt(e.NewIndex)
                InsertItem(e.NewIndex, GLServiceQuoteLine.GetObject(objQuoteLineSource))

            End Select

            ' Validation runs on the replacement line, which sits at the same index.
            Me(e.NewIndex).RunLineValidationRefreshRules()

          Finally
            Me.RaiseListChangedEvents = RaiseListChangedEvents
          End Try
        End If
      End If
    End Sub

    Friend Function ContainsDeleted() As Boolean
      ' Deleted lines that were never saved are ignored, so this is true only when a stored line
      ' has been deleted.
      Return DeletedList.Any(Function(obj) Not obj.IsNew)
    End Function

#End Region

#Region "Constructors"

    Private Sub New()
      ' require use of factory
    End Sub

    Friend Shared Function NewList() As ServiceQuoteLineList
      Return DataPortal.CreateChild(Of ServiceQuoteLineList)()
    End Function

    Friend Shared Function GetList(edr As ExtendedSafeDataReader, ByVal isProcessed As Boolean) As ServiceQuoteLineList
      ' The reader and flag are passed to Child_Fetch through the data portal.
      Return DataPortal.FetchChild(Of ServiceQuoteLineList)(edr, isProcessed)
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' IsPosted receives GetList's isProcessed. Each row's ServiceLineTypeId chooses the subclass,
    ''' and rows of any other type are skipped. If a read throws, events stay off.
    ''' </summary>
    Private Shadows Sub Child_Fetch(edr As ExtendedSafeDataReader, ByVal IsPosted As Boolean)
      RaiseListChangedEvents = False
      Do While edr.Read()
        Select Case edr.GetEnum(Of ServiceLineType)("ServiceLineTypeId")

          Case ServiceLineType.LB
            Me.Add(LBServiceQuoteLine.GetObject(edr, IsPosted))

          Case ServiceLineType.IC
            Me.Add(ICServiceQuoteLine.GetObject(edr, IsPosted))

          Case ServiceLineType.GL
            Me.Add(GLServiceQuoteLine.GetObject(edr, IsPosted))

        End Select
      Loop
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

  Public Class ServiceTransactionExtendedSecurity

    Private Sub New()
      'No public constructor
    End Sub

#Region "Security"

    Public Shared Function CanCorrectServiceActionTransaction() As Boolean
      ' The key is this class's full type name followed by ".CanCorrectServiceAction".
      Return Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal().CanAccessObject(String.Format("{0}.{1}", GetType(ServiceTransactionExtendedSecurity).FullName, "CanCorrectServiceAction"))
    End Function

    Public Shared Function CanCorrectServiceJournalTransaction() As Boolean
      ' The same check as above, with the ".CanCorrectServiceJournal" suffix.
      Return Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal().CanAccessObject(String.Format("{0}.{1}", GetType(ServiceTransactionExtendedSecurity).FullName, "CanCorrectServiceJournal"))
    End Function

#End Region

  End Class

End Namespace
