' Builds a read-only collection of serial rows from a reader already positioned on the serial
' result set, and reports whether the licence includes the "IC SER" module.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Licensing

Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class SerialNumbersInfoList
        Inherits CalvefenReadOnlyListBase(Of SerialNumbersInfoList, SerialNumbersInfo)

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As SerialNumbersInfoList
            Return DataPortal.FetchChild(Of SerialNumbersInfoList)(edr)
        End Function

#End Region

#Region " Data Access & Factory Hooks "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' Unlocks the list and mutes change events while adding one child per row until Read
            ' returns False, then restores both. An empty set gives an empty list, and the reader
            ' stays open.
            IsReadOnly = False
            RaiseListChangedEvents = False

            While edr.Read()
                Add(SerialNumbersInfo.GetObject(edr))
            End While

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

        Public Shared Function CanAccess() As Boolean
            Return LicenseRights.ModuleRights.HasModule("IC SER")
        End Function

#End Region

    End Class

End Namespace
