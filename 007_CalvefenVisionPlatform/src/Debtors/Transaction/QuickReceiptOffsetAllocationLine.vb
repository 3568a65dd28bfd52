' Defines a minimal editable transaction line for quick receipt offset allocations that carries
' only an Id and free-form Notes to meet the ITransactionLine contract.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Debtors.Transaction

  <Serializable()> _
  Public Class QuickReceiptOffsetAllocationLine
    Inherits CalvefenGeneralBusinessBase(Of QuickReceiptOffsetAllocationLine)
    Implements ITransactionLine

#Region " Business Properties & Methods "

     Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Property Notes As String Implements ITransactionLine.Notes

    Public Sub DoProcess() Implements ITransactionLine.DoProcess

    End Sub

    ''' <summary>
    ''' Passes True to CSLA's MarkDirty, which flags the object dirty without raising a property
    ''' changed notification.
    ''' </summary>
    Public Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty
      MyBase.MarkDirty(True)
    End Sub

    Public Function Copy() As ITransactionLine Implements ITransactionLine.Copy
      Return Nothing
    End Function

#End Region

#Region " Factory Methods "

    Public Sub New()

    End Sub

#End Region

  End Class
End Namespace
