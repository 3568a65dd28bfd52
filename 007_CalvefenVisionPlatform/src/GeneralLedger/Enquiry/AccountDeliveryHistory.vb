' Extends the generic account transaction history with a lazily fetched list of delivery lines for
' the account Id and the StartDate to EndDate range held by the base class.
Imports Csla

Namespace GeneralLedger.Enquiry


  <Serializable()> _
  Public Class AccountDeliveryHistory
    Inherits AccountTransactionHistory(Of AccountDeliveryHistory)

    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of AccountDeliveryLineInfoList) = RegisterProperty(Of AccountDeliveryLineInfoList)(GetType(AccountDeliveryHistory), New PropertyInfo(Of AccountDeliveryLineInfoList)("LineList"))
    Public ReadOnly Property LineList As AccountDeliveryLineInfoList
      Get
        If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
          LoadProperty(_LineListProperty, AccountDeliveryLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
        End If
        Return GetProperty(_LineListProperty)
      End Get
    End Property

    Public Overrides Sub InvalidateData()
      ' Clearing to Nothing makes the next LineList read fetch again; changing the dates alone
      ' does not.
      LoadProperty(_LineListProperty, Nothing)
    End Sub

  End Class

End Namespace
