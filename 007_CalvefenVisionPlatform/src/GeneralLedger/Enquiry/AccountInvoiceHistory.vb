' Gives the account transaction history an invoice line list, fetched from the database the first
' time LineList is read and then reused until InvalidateData drops it.
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace GeneralLedger.Enquiry

  <Serializable()> _
  Public Class AccountInvoiceHistory
    Inherits AccountTransactionHistory(Of AccountInvoiceHistory)

    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of AccountInvoiceLineInfoList) = RegisterProperty(Of AccountInvoiceLineInfoList)(GetType(AccountInvoiceHistory), New PropertyInfo(Of AccountInvoiceLineInfoList)("LineList"))
    Public ReadOnly Property LineList As AccountInvoiceLineInfoList
      Get
        ' A missing field or a Nothing value both trigger a fetch with the current Id, StartDate
        ' and EndDate.
        If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
          LoadProperty(_LineListProperty, AccountInvoiceLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
        End If
        Return GetProperty(_LineListProperty)
      End Get
    End Property

    Public Overrides Sub InvalidateData()
      LoadProperty(_LineListProperty, Nothing)
    End Sub

  End Class

End Namespace
