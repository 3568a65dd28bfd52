' Read-only business object whose Id is always 1, with no other properties or loading logic.
Imports Calvefen.Vision.Platform.Core

Namespace Common

    Public Class VisionSQLManager
        Inherits CalvefenReadOnlyBase(Of VisionSQLManager)

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return 1
            End Get
        End Property

    End Class

End Namespace
