Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace JobCosting
    ''' <summary>
    ''' A job estimate template, the parent of its JobEstimateTemplateLine rows.
    ''' </summary>
    <Serializable()> _
    Public Class JobEstimateTemplate
        Inherits CalvefenBusinessBase(Of JobEstimateTemplate)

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
