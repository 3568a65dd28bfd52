' Adds service request details and location details to a transfer line, both read-only.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Service

Namespace Inventory.Transaction

    Public Interface IServiceTransferLine
        ReadOnly Property ServiceRequestDetails As ServiceRequestDetailInfo
        ReadOnly Property LocationDetails As Platform.Inventory.LocationDetailInfo
    End Interface

End Namespace
