Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace ContactManagement
    ''' <summary>
    ''' A marketing campaign (the editable record; ContactManagement.Enquiry.Campaign is its enquiry
    ''' view). Its documents and quick-search entries are keyed by this type.
    ''' </summary>
    <Serializable()> _
    Public Class Campaign
        Inherits CalvefenBusinessBase(Of Campaign)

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
