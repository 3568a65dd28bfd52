' Builds a read-only collection of lot rows from a reader already positioned on the lot result
' set, one child per row, and reports whether the licence includes the "IC LOT" module.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Licensing

Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class LotNumbersInfoList
        Inherits CalvefenReadOnlyListBase(Of LotNumbersInfoList, LotNumbersInfo)

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As LotNumbersInfoList
            Return DataPortal.FetchChild(Of LotNumbersInfoList)(edr)
        End Function

#End Region

#Region " Data Access & Factory Hooks "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' Unlocks the list and mutes change events while adding rows until Read returns False,
            ' then restores both. An empty result set gives an empty list, and the reader stays
            ' open for the caller.
            IsReadOnly = False
            RaiseListChangedEvents = False

            While edr.Read()
                Add(LotNumbersInfo.GetObject(edr))
            End While

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

        Public Shared Function CanAccess() As Boolean
            Return LicenseRights.ModuleRights.HasModule("IC LOT")
        End Function

#End Region

    End Class

End Namespace
