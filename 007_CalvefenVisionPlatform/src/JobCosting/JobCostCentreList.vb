' Editable child list of job cost centres, either filled from a reader supplied by its parent or
' created empty through the data portal.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace JobCosting

    <Serializable()>
    Public NotInheritable Class JobCostCentreList
        Inherits CalvefenBusinessListBase(Of JobCostCentreList, JobCostCentre)

#Region " Constructor "

        Private Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As JobCostCentreList
            Return DataPortal.FetchChild(Of JobCostCentreList)(edr)
        End Function

        ''' <summary>
        ''' Data binding calls this when it needs a new row; the item comes from
        ''' JobCostCentre.NewObject and is added to the list before being returned.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim returnObject As JobCostCentre = JobCostCentre.NewObject()
            Add(returnObject)
            Return returnObject
        End Function

        Friend Shared Function NewList() As JobCostCentreList
            Return DataPortal.CreateChild(Of JobCostCentreList)()
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' Reads every remaining row of the caller's reader, so nothing is left in that result
            ' set afterwards.
            While edr.Read
                MyBase.Add(JobCostCentre.GetObject(edr))
            End While
        End Sub

#End Region


    End Class


End Namespace
