' Holds the editable cost centre children of a job template, either loaded from a reader the
' caller supplies or created empty. New rows are made through the child factory.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting

    <Serializable()>
    Public NotInheritable Class JobTemplateCostCentreList
        Inherits CalvefenBusinessListBase(Of JobTemplateCostCentreList, JobTemplateCostCentre)

#Region "Business Methods"

        Protected Overrides Function AddNewCore() As Object

            ' New rows come from JobTemplateCostCentre.NewObject, so each one gets an Id from
            ' Child_Create before it joins the list and is returned to the binding caller.
            Dim item = JobTemplateCostCentre.NewObject()
            Me.Add(item)

            Return item

        End Function

#End Region

#Region "Constructor"

        Private Sub New()

            ' require use of factory method

        End Sub

#End Region

#Region "Factory Methods"

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As JobTemplateCostCentreList
            Return DataPortal.FetchChild(Of JobTemplateCostCentreList)(edr)
        End Function

        Friend Shared Function NewList() As JobTemplateCostCentreList
            Return DataPortal.CreateChild(Of JobTemplateCostCentreList)()
        End Function

#End Region

#Region " Server-side code "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Reads the caller's reader to its end, adding one child per row, and does not dispose
            ' it; an empty reader gives an empty list.
            Do While edr.Read
                Add(JobTemplateCostCentre.GetObject(edr))
            Loop

        End Sub

#End Region

    End Class

End Namespace
