' Holds the ordered lines of a stock transfer and picks the concrete line class from each line's
' TransferType, both when loading reader rows and when a line is added. A new line copies Source
' and Destination from the last line of the root StockTransfer. When a line's TransferType
' property changes, that line is swapped in place for an instance of the matching class built from
' the old one. Inserting or removing a line flags every line from that position onward as dirty.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Inventory.Transaction

  <Serializable()>
  Public NotInheritable Class StockTransferLineList
    Inherits CalvefenBusinessListBase(Of StockTransferLineList, StockTransferLine)
    Implements IStockTransferLineList

#Region " Methods "

    Friend Sub CheckRules()
      ' Iterates over a snapshot from ToList rather than the live list.
      Me.ToList.ForEach(Sub(obj) obj.CheckRules())
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
      MyBase.RemoveItem(index)
      ' Every line from index to the end has moved down one position, so each one that is still
      ' clean is marked dirty.
      For i As Integer = index To Me.Count - 1
        If Not Me.Item(i).IsDirty Then
          CType(Me.Item(i), ITransactionLine).MarkAsDirty()
        End If
      Next
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As StockTransferLine)
      MyBase.InsertItem(index, item)
      ' Marking is skipped while change events are suppressed, such as during Child_Fetch and the
      ' type swap in OnListChanged, so those inserts leave the following lines untouched.
      If Me.RaiseListChangedEvents Then
        For i As Integer = index To Me.Count - 1
          If Not Me.Item(i).IsDirty Then
            CType(Me.Item(i), ITransactionLine).MarkAsDirty()
          End If
        Next
      End If
    End Sub

    Public Function AddNew(ByVal type As TransferType, Optional runLineValidationRules As Boolean = True) As StockTransferLine
      Dim NewLine As StockTransferLine = Nothing

      Select Case type
        Case TransferType.LocationToLocation
          NewLine = L2LStockTransferLine.NewObject

        Case TransferType.LocationToJob
          NewLine = L2JStockTransferLine.NewObject

        Case TransferType.JobToLocation
          NewLine = J2LStockTransferLine.NewObject

        Case TransferType.ServiceToLocation
          NewLine = S2LStockTransferLine.NewObject

        Case TransferType.LocationToService
          NewLine = L2SStockTransferLine.NewObject
      End Select

      ' Runs before Add, so the root transfer's last line is still the previous line.
      UpdateNewLineValues(NewLine)
      Me.Add(NewLine)
      If Not Me.RaiseListChangedEvents Then
        OnListChanged(New ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.ItemAdded, Me.Count - 1))
      End If

      ' Callers can pass False to defer ValidateNewLine.
      If runLineValidationRules Then NewLine.ValidateNewLine()

      Return NewLine
    End Function

    Protected Overrides Function AddNewCore() As Object
      ' With no lines the default is LocationToLocation; otherwise the last line's type repeats,
      ' so after a LocationToJob line the next new line is also LocationToJob.
      If Me.Count = 0 Then
        Return Me.AddNew(TransferType.LocationToLocation)
      Else
        Return Me.AddNew(Me.Last.TransferType)
      End If
    End Function

    Private Sub UpdateNewLineValues(ByVal NewLine As StockTransferLine)
      ' Throws if the root parent is not a StockTransfer; with no lines LastOrDefault gives
      ' Nothing and the new line keeps its factory values.
      Dim line = DirectCast(Me.RootParent, StockTransfer).Lines.LastOrDefault
      If line IsNot Nothing Then

        NewLine.Source = line.Source
        NewLine.Destination = line.Destination
      End If
    End Sub

    Protected Overrides Sub OnListChanged(e As ComponentModel.ListChangedEventArgs)
      If Me.RaiseListChangedEvents Then
        MyBase.OnListChanged(e)
      End If
      If e.ListChangedType = ComponentModel.ListChangedType.ItemChanged Then
        If e.PropertyDescriptor IsNot Nothing AndAlso e.PropertyDescriptor.Name = "TransferType" Then
          ' Suppressing events keeps the RemoveAt and InsertItem below from raising further
          ' notifications while the swap runs; Finally restores the earlier setting even if
          ' construction fails.
          Dim rle As Boolean = Me.RaiseListChangedEvents : Try : Me.RaiseListChangedEvents = False
            ' The old line is held before removal because the replacement is built from it.
            Dim line As IStockTransferLine = Me.Item(e.NewIndex)
            Select Case Me.Item(e.NewIndex).TransferType
              Case TransferType.LocationToLocation
                Me.RemoveAt(e.NewIndex)
                Me.InsertItem(e.NewIndex, L2LStockTransferLine.NewObject(line))
              Case TransferType.LocationToJob
                Me.RemoveAt(e.NewIndex)
                Me.InsertItem(e.NewIndex, L2JStockTransferLine.NewObject(line))
              Case TransferType.JobToLocation
                Me.RemoveAt(e.NewIndex)
                Me.InsertItem(e.NewIndex, J2LStockTransferLine.NewObject(line))
              Case TransferType.ServiceToLocation
                Me.RemoveAt(e.NewIndex)
                Me.InsertItem(e.NewIndex, S2LStockTransferLine.NewObject(line))
              Case TransferType.LocationToService
                Me.RemoveAt(e.NewIndex)
                Me.InsertItem(e.NewIndex, L2SStockTransferLine.NewObject(line))
            End Select

            ' Validation runs on whatever line now sits at that index, including when no case
            ' matched and nothing was replaced.
            Me.Item(e.NewIndex).ValidateNewLine()
          Finally : Me.RaiseListChangedEvents = rle
          End Try
        End If
      End If
      ' Only fires when the deleted list holds a line that was already persisted, but then every
      ' deleted line with a Tracking object has that object marked deleted, new ones included.
      If e.ListChangedType = ComponentModel.ListChangedType.ItemDeleted AndAlso Me.ContainsDeleted Then
        Me.DeletedList.ForEach(Sub(t)
                                 Dim tt = TryCast(t, ITrackingTransactionLine)
                                 If tt IsNot Nothing Then
                                   Dim tr = tt.Tracking
                                   If tr IsNot Nothing Then tr.MarkDeleted()
                                 End If
                               End Sub)
      End If

    End Sub

    Friend Function ContainsDeleted() As Boolean
      ' Lines that were never saved do not count, so removing an unsaved line returns False.
      Return (From d In Me.DeletedList Where Not d.IsNew).Any
    End Function

#End Region

#Region " Constructors "

    Private Sub New()
      ' require use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

    Public Shared Function NewList() As StockTransferLineList
      ' CSLA child creation, so the list is saved as part of its parent rather than on its own.
      Return DataPortal.CreateChild(Of StockTransferLineList)()
    End Function

    Public Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As StockTransferLineList
      ' FetchChild passes the reader to Child_Fetch, which reads all remaining rows.
      Return DataPortal.FetchChild(Of StockTransferLineList)(edr)
    End Function

#End Region

#Region " Data Access "

#Region " Child "

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      ' Suppressing events keeps InsertItem from marking loaded lines dirty.
      Me.RaiseListChangedEvents = False
      With edr
        Do While .Read
          Select Case .GetEnum(Of TransferType)("TransferTypeId")
            Case TransferType.LocationToLocation
              Me.Add(L2LStockTransferLine.GetObject(edr))
            Case TransferType.LocationToJob
              Me.Add(L2JStockTransferLine.GetObject(edr))
            Case TransferType.JobToLocation
              Me.Add(J2LStockTransferLine.GetObject(edr))
            Case TransferType.LocationToService
              Me.Add(L2SStockTransferLine.GetObject(edr))
            Case TransferType.ServiceToLocation
              Me.Add(S2LStockTransferLine.GetObject(edr))
            Case Else
              ' A TransferTypeId outside the five known types stops the load with an exception.
              Throw New InvalidCastException

          End Select
        Loop

      End With
      Me.RaiseListChangedEvents = True
    End Sub

#End Region

#End Region

#Region " Property Redirects "

    Public ReadOnly Property RootParent As IStockTransaction Implements IStockTransferLineList.RootParent
      Get
        ' Returns Nothing when the parent is not an IStockTransaction.
        Return TryCast(Me.Parent, IStockTransaction)
      End Get
    End Property
#End Region

  End Class

End Namespace
