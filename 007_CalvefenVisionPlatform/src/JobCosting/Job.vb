Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace JobCosting
    ''' <summary>
    ''' A job (the editable record; JobCosting.Enquiry.Job is its enquiry view).
    ''' </summary>
    <Serializable()> _
    Public Class Job
        Inherits CalvefenBusinessBase(Of Job)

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
