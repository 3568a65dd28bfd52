' Bindable list of cashbook lines, flagged when it is a split list.
Namespace Cashbook.Transaction
  Public Interface ICashbookLineList
    Inherits System.ComponentModel.IBindingList


    ReadOnly Property IsSplitList() As Boolean

  End Interface
End Namespace
