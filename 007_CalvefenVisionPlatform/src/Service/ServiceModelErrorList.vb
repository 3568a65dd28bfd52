' Holds the editable ServiceModelError children of a service model, either created empty by
' NewList or filled from a reader the caller has already executed, with one item per remaining
' row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

<Serializable>
Public NotInheritable Class ServiceModelErrorList
    Inherits CalvefenBusinessListBase(Of ServiceModelErrorList, ServiceModelError)

#Region "Collection Behaviour"

    Protected Overrides Function AddNewCore() As Object
        ' Created through the data portal so Child_Create gives the new item its Id and its Active
        ' default.
        Dim item As ServiceModelError = DataPortal.CreateChild(Of ServiceModelError)()
        MyBase.Add(item)
        Return item
    End Function

#End Region

#Region "Factory Methods"

    Private Sub New()
        ' require use of factory methods
    End Sub

    Friend Shared Function NewList() As ServiceModelErrorList

        Return DataPortal.CreateChild(Of ServiceModelErrorList)()

    End Function

    Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As ServiceModelErrorList
        Return DataPortal.FetchChild(Of ServiceModelErrorList)(edr)
    End Function

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        Try
            RaiseListChangedEvents = False

            While edr.Read()
                MyBase.Add(ServiceModelError.GetObject(edr))
            End While
        Finally
            ' Events come back on even if reading a row throws.
            RaiseListChangedEvents = True
        End Try
    End Sub

#End Region

End Class

End Namespace
