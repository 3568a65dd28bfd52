' Builds a read-only collection of job cost centres from a caller's data reader, turning each
' remaining row into a JobCostCentre child.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Attributes
Imports sc = Calvefen.Vision.Platform.Controllers
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace JobCosting.Enquiry

    <Serializable()> _
    Public NotInheritable Class JobCostCentreList
        Inherits CalvefenReadOnlyListBase(Of JobCostCentreList, JobCostCentre)

#Region " PortalCode "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function GetList(ByVal edr As Data.ExtendedSafeDataReader) As JobCostCentreList
            Return New JobCostCentreList(edr)
        End Function

        Private Sub New(ByVal edr As Data.ExtendedSafeDataReader)

            ' Adding is unlocked and change events are muted only while rows are added. The reader
            ' is read to its end but not closed here.
            IsReadOnly = False

            RaiseListChangedEvents = False

            While edr.Read
                Me.Add(JobCostCentre.GetObject(edr))
            End While

            RaiseListChangedEvents = True

            IsReadOnly = True

        End Sub

#End Region

    End Class

End Namespace
