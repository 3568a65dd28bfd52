' Holds a job's editable stage entries as a child list of JobStage, filled from a reader or
' created empty.
Imports Csla

Namespace JobCosting
<Serializable()> _
Public NotInheritable Class JobStageList
    Inherits Core.CalvefenBusinessListBase(Of JobStageList, JobStage)

    ''' <summary>
    ''' Creates new entries through JobStage.NewObject so each one gets a local id from Child_Create
    ''' before it is added.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
        Dim newStage As JobStage = JobStage.NewObject
        Me.Add(newStage)
        Return newStage
    End Function

#Region " Creation "

    Private Sub New()
        ' required by MobileFormatter
    End Sub

    Friend Shared Function GetList(ByVal edr As Core.Data.ExtendedSafeDataReader) As JobStageList
        Return DataPortal.FetchChild(Of JobStageList)(edr)
    End Function

    Friend Shared Function NewList() As JobStageList
        Return DataPortal.CreateChild(Of JobStageList)()
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Adds an entry for every remaining row of the caller's reader, which must be positioned
    ''' before its first row.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
        While edr.Read
            Add(JobStage.GetObject(edr))
        End While
    End Sub

#End Region

End Class
End Namespace
