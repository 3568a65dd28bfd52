' Holds a creditor transaction history whose line list is fetched on first read for the inherited
' Id, StartDate and EndDate. InvalidateData drops the cached list, so the next read of LineList
' queries again with whatever dates are current at that moment.
Imports Csla
Imports Calvefen.Vision.Platform.Enquiry

Namespace GeneralLedger.Enquiry

    <Serializable()>
    Public Class CreditorHistory
        Inherits ProjectTransactionHistory(Of CreditorHistory)
        Implements IInvalidateViewData

        Public Sub New()

        End Sub

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of CreditorLineInfoList) = RegisterProperty(Of CreditorLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As CreditorLineInfoList
            Get
                ' Nothing means either never loaded or cleared by InvalidateData; either way one
                ' fetch happens here, and later reads reuse the cached list.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, CreditorLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Public Overrides Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, Nothing)
        End Sub

    End Class

End Namespace
