Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace GeneralLedger
    ''' <summary>
    ''' A general ledger account (the editable record; GeneralLedger.Enquiry.Account is its enquiry view).
    ''' </summary>
    <Serializable()> _
    Public Class Account
        Inherits CalvefenBusinessBase(Of Account)

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Sub New()
            ' require use of factory methods
        End Sub

    End Class
End Namespace
