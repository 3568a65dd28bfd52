Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common.Enquiry

    ''' <summary>
    ''' Service action history of one record; each derived history names the object type whose
    ''' service actions it shows (a product or a structured product).
    ''' </summary>
    <Serializable()>
    Public MustInherit Class ServiceActionHistory(Of T As ServiceActionHistory(Of T))
        Inherits CalvefenBusinessBase(Of T)

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public MustOverride Property ObjectTypeId As ObjectType

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
            LoadProperty(_IdProperty, criteria.Value)
        End Sub

    End Class

End Namespace
