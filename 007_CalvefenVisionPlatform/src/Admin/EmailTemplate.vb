Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Admin
''' <summary>
''' One e-mail template, a child of EmailTemplateList.
''' </summary>
<Serializable()> Public Class EmailTemplate
    Inherits CalvefenBusinessBase(Of EmailTemplate)

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Id)

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Sub New()
        MarkAsChild()
    End Sub

End Class
End Namespace
