' Defines the editable collection of quick receipt offset allocation lines, which NewList creates
' as a CSLA child object by passing False to its create hook.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Debtors.Transaction
  <Serializable()> _
  Public Class QuickReceiptOffsetAllocationLineList
    Inherits CalvefenBusinessListBase(Of QuickReceiptOffsetAllocationLineList, QuickReceiptOffsetAllocationLine)

#Region " Factory Methods "

    Public Sub New()

    End Sub

    Friend Shared Function NewList() As QuickReceiptOffsetAllocationLineList
      Return DataPortal.CreateChild(Of QuickReceiptOffsetAllocationLineList)(False)
    End Function

#End Region

  End Class
End Namespace
