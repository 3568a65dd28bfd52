Imports Csla
Imports Calvefen.Vision.Platform.BusinessActivity.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace BusinessActivity.Transaction

#Region " TaxBoxList "

  ''' <summary>
  ''' A collection of <see cref="TaxBox">TaxBox</see> objects.
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class TaxBoxList
    Inherits CalvefenBusinessListBase(Of TaxBoxList, TaxBox)

    Private _dataChanged As Boolean

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Both this and UseBasActivityStatement are True for a mix of box kinds. Both are False for an
    ''' empty list.
    ''' </summary>
    Public ReadOnly Property HasCalculationSheet() As Boolean
      Get
        Return Me.Any(Function(obj) obj.CalculationSheet = True)
      End Get
    End Property

    Public ReadOnly Property UseBasActivityStatement() As Boolean
      Get
        Return Me.Any(Function(obj) obj.CalculationSheet = False)
      End Get
    End Property

    ''' <summary>
    ''' Set only by an Amount change. Cleared only by ResetDataChangedFlag and at the end of the
    ''' fetch.
    ''' </summary>
    Public ReadOnly Property DataChanged As Boolean
      Get
        Return _dataChanged
      End Get
    End Property

    Public Sub ResetDataChangedFlag()
      _dataChanged = False
    End Sub

    ''' <summary>
    ''' Gets the tax period transactions of the CloseTaxPeriod parent.
    ''' </summary>
    ''' <value>The parent's tax period transactions, or Nothing when there is no parent.</value>
    Public ReadOnly Property TaxPeriodTransactions() As TaxPeriodTransactionInfoList
      Get
        ' The parent must be a CloseTaxPeriod, or the CType below throws InvalidCastException.
        If Not (Me.Parent Is Nothing) Then
          Return CType(Parent, CloseTaxPeriod).TaxPeriodTransactions
        End If

        Return Nothing
      End Get
    End Property

#End Region

#Region " List Behaviour "

    ' Ensure we reference tax box children
    Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
      ' Events are suppressed while every box recalculates, so recalculation does not raise a
      ' notification per box. The base call comes after they are restored.
      RaiseListChangedEvents = False

      If (Not e.PropertyChangedArgs Is Nothing AndAlso
          e.PropertyChangedArgs.PropertyName = "Amount") Then
        ' Any box's Amount change recalculates every box, not only the changed one.
        Me.ToList.ForEach(Sub(obj) obj.Calculate())
        _dataChanged = True
      End If

      RaiseListChangedEvents = True
      MyBase.OnChildChanged(e)
    End Sub

#End Region

#Region " Factory Methods "

    Private Sub New()
      'Prevent direct creation 
    End Sub

    Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As TaxBoxList
      Return DataPortal.FetchChild(Of TaxBoxList)(edr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Loads all tax boxes for the Tax Period Child.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

      RaiseListChangedEvents = False

      Do While edr.Read
        Add(TaxBox.GetObject(edr))
      Loop

      ' Calculate each of the boxes.
      Me.ToList.ForEach(Sub(obj) obj.Calculate(True))
      _dataChanged = False

      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

#End Region

End Namespace
