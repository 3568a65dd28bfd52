' Adds job and location details to a transfer line, plus a read-only set of allowed base cost
' categories.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.JobCosting

Namespace Inventory.Transaction

    Public Interface IJobTransferLine
        ReadOnly Property JobDetails As JobDetailInfo
        ReadOnly Property LocationDetails As Platform.Inventory.LocationDetailInfo
        ReadOnly Property AllowedBaseCostCategories As IEnumerable(Of BaseCostCategory)
    End Interface

End Namespace
