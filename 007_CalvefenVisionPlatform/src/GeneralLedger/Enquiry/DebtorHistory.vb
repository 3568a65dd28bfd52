' Holds a debtor transaction history over the inherited Id, StartDate and EndDate, with its line
' list loaded lazily. The list is fetched once on first read of LineList and kept until
' InvalidateData sets it back to Nothing. Changing the dates alone does not refresh it.
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Rules
Imports Csla.Validation
Imports Csla.Rules.CommonRules
Imports Calvefen.Vision.Platform.Enquiry

Namespace GeneralLedger.Enquiry

    <Serializable()> _
    Public Class DebtorHistory
        Inherits ProjectTransactionHistory(Of DebtorHistory)
        Implements IInvalidateViewData

#Region " Business Methods "

#Region " Properties "

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of DebtorLineInfoList) = RegisterProperty(Of DebtorLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As DebtorLineInfoList
            Get
                ' ReadProperty reads the field without an authorization check, so the load can run
                ' before GetProperty applies the normal read rules.
                If Me.ReadProperty(_LineListProperty) Is Nothing Then
                    Me.LoadProperty(_LineListProperty, DebtorLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return Me.GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Methods "

#End Region

        Public Overrides Sub InvalidateData() Implements Platform.Enquiry.IInvalidateViewData.InvalidateData
            ' Setting the field to Nothing is the only reset; the next LineList read refetches.
            Me.LoadProperty(Of DebtorLineInfoList)(_LineListProperty, Nothing)
        End Sub

#End Region

    End Class

End Namespace
