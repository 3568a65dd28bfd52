' Editable collection of JobTemplateStage children for one job template. It is either filled from
' a reader the caller supplies or created empty. Rows added through data binding come from
' JobTemplateStage.NewObject, so each gets the Id at creation that UniqueStage relies on.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting

    <Serializable()> _
    Public NotInheritable Class JobTemplateStageList

        Inherits Core.CalvefenBusinessListBase(Of JobTemplateStageList, JobTemplateStage)

#Region " Business Properties and Methods "

        Protected Overrides Function AddNewCore() As Object

            Dim newItem As JobTemplateStage = JobTemplateStage.NewObject
            Me.Add(newItem)
            Return newItem

        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As JobTemplateStageList

            Return DataPortal.FetchChild(Of JobTemplateStageList)(edr)

        End Function

        Friend Shared Function NewList() As JobTemplateStageList

            Return DataPortal.CreateChild(Of JobTemplateStageList)()

        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Consumes every remaining row of the reader's current result set, so the caller must
            ' position the reader on the stage rows first.
            While edr.Read
                Me.Add(JobTemplateStage.GetObject(edr))
            End While

        End Sub

#End Region


    End Class


End Namespace
