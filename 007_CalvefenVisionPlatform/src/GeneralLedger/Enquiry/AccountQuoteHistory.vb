' Adds a quote line list to the account transaction history, loaded on demand from
' AccountQuoteLineInfoList for the account Id and date range and cached on the object.
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace GeneralLedger.Enquiry

  <Serializable()> _
  Public Class AccountQuoteHistory
    Inherits AccountTransactionHistory(Of AccountQuoteHistory)

    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of AccountQuoteLineInfoList) = RegisterProperty(Of AccountQuoteLineInfoList)(GetType(AccountQuoteHistory), New PropertyInfo(Of AccountQuoteLineInfoList)("LineList"))
    Public ReadOnly Property LineList As AccountQuoteLineInfoList
      Get
        If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
          LoadProperty(_LineListProperty, AccountQuoteLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
        End If
        Return GetProperty(_LineListProperty)
      End Get
    End Property

    ''' <summary>
    ''' Resets the cached list so the next LineList read runs a fresh query with whatever dates are
    ''' then set.
    ''' </summary>
    Public Overrides Sub InvalidateData()
      LoadProperty(_LineListProperty, Nothing)
    End Sub

  End Class

End Namespace
