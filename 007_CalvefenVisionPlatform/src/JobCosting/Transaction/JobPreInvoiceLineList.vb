' Holds the lines of a JobPreInvoice, reached through RootParent, and keeps them consistent as
' lines are added or removed. Inserting or removing a line marks every line from that position
' onward dirty. A newly added line takes its analysis code and sales representative from the
' header, job or customer, according to the job costing defaults. Child_Fetch fills the list from
' a reader with list events off, so loading does not mark lines dirty.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting.Transaction

  <Serializable()> _
  Public NotInheritable Class JobPreInvoiceLineList
    Inherits CalvefenBusinessListBase(Of JobPreInvoiceLineList, JobPreInvoiceLine)

#Region "Properties"

    ''' <summary>
    ''' The parent cast to JobPreInvoice; the cast throws if the list has any other parent type, and
    ''' every header and default lookup in OnListChanged goes through it.
    ''' </summary>
    Public Shadows ReadOnly Property RootParent As JobPreInvoice
      Get
        Return DirectCast(Parent, JobPreInvoice)
      End Get
    End Property

#End Region

#Region "Event Initiators"

    Protected Overrides Sub RemoveItem(index As Integer)
      MyBase.RemoveItem(index)
      ' Lines after the removed one have each moved down one place, so every line from the vacated
      ' index to the end is marked dirty because its position changed.
      For i As Integer = index To Count - 1
        If Not Me(i).IsDirty Then
          DirectCast(Me(i), Core.Transaction.ITransactionLine).MarkAsDirty()
        End If
      Next
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As JobPreInvoiceLine)
      MyBase.InsertItem(index, item)
      ' Skipped while list events are off, as in Child_Fetch, so rows read from the database are
      ' not marked dirty as they load.
      If RaiseListChangedEvents Then
        For i As Integer = index To Count - 1
          If Not Me(i).IsDirty Then
            DirectCast(Me(i), Core.Transaction.ITransactionLine).MarkAsDirty()
          End If
        Next
      End If
    End Sub

    Friend Function ContainsDeleted() As Boolean
      ' A line that was new when removed has no stored row, so only a deleted line that existed
      ' before counts.
      Return DeletedList.Any(Function(obj) obj.IsNew = False)
    End Function

    Protected Overrides Function AddNewCore() As Object
      Dim item As JobPreInvoiceLine = JobPreInvoiceLine.NewObject()
      ' Added before its validation is refreshed, so the ItemAdded defaults from OnListChanged are
      ' already on the line.
      Add(item)
      item.RefreshNewLineValidation()
      Return item
    End Function

    Protected Overrides Sub OnListChanged(e As System.ComponentModel.ListChangedEventArgs)
      If RaiseListChangedEvents Then MyBase.OnListChanged(e)

      If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
        'Propagate the analysis code down
        Select Case Me.RootParent.Defaults.JC.AnalysisCodeLevel
          Case Core.Enumerations.TransactionLevelMethod.ByHeader
            Me.Item(e.NewIndex).AnalysisCode = Me.RootParent.AnalysisCode
          Case Core.Enumerations.TransactionLevelMethod.ByLine
            ' Only a line with no description yet gets a default. The job's code wins when it is
            ' nonzero, else the customer's: job 0 and customer 12 gives 12.
            If String.IsNullOrEmpty(Item(e.NewIndex).Description) Then
              Item(e.NewIndex).AnalysisCode = If(Me.RootParent.JobDetails.AnalysisCode <> 0, Me.RootParent.JobDetails.AnalysisCode, Me.RootParent.CustomerDetails.AnalysisCode)
            End If
        End Select

        Select Case Me.RootParent.Defaults.JC.SalesRepLevel
          Case Core.Enumerations.TransactionLevelMethod.ByHeader
            Me.Item(e.NewIndex).SalesRepresentative = Me.RootParent.SalesRepresentative
          Case Core.Enumerations.TransactionLevelMethod.ByLine
            If String.IsNullOrEmpty(Item(e.NewIndex).Description) Then
              Item(e.NewIndex).SalesRepresentative = If(Me.RootParent.JobDetails.SalesRepresentative <> 0, Me.RootParent.JobDetails.SalesRepresentative, Me.RootParent.CustomerDetails.SalesRepresentative)
            End If
        End Select

      End If
    End Sub

#End Region

#Region "Factory Methods"

    Private Sub New()
      MyBase.New()
    End Sub

    Friend Shared Function NewList() As JobPreInvoiceLineList
      Return DataPortal.CreateChild(Of JobPreInvoiceLineList)()
    End Function

    Friend Shared Function GetList(edr As ExtendedSafeDataReader) As JobPreInvoiceLineList
      Return DataPortal.FetchChild(Of JobPreInvoiceLineList)(edr)
    End Function

    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

      Me.RaiseListChangedEvents = False

      While edr.Read
        Me.Add(JobPreInvoiceLine.GetObject(edr))
      End While

      Me.RaiseListChangedEvents = True

    End Sub

#End Region

    Private Sub JobPreInvoiceLineList_ChildChanged(sender As Object, e As Csla.Core.ChildChangedEventArgs) Handles Me.ChildChanged

    End Sub

  End Class

End Namespace
