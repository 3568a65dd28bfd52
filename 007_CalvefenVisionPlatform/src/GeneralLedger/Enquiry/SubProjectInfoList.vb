' Builds a read-only list of sub-projects from a data reader. GetList hands the reader to the data
' portal as a child fetch, and Child_Fetch advances through every remaining row. For each row it
' adds one SubProjectInfo, which reads the row the loop has just moved to.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger.Enquiry

  <Serializable()> _
  Public Class SubProjectInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of SubProjectInfoList, SubProjectInfo)

#Region " Constructor "

    Private Sub New()
      ' Require use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As SubProjectInfoList
      Return DataPortal.FetchChild(Of SubProjectInfoList)(edr)
    End Function


#End Region


#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

      ' The list is unlocked and change events are muted while items are added, then both are
      ' restored. A reader with no rows yields an empty list that is still read-only.
      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False
      ' Read moves to the next row before each item is built, so the reader should start before
      ' the first row it should include.
      Do While edr.Read
        Me.Add(SubProjectInfo.GetObject(edr))
      Loop
      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True

    End Sub

#End Region


  End Class

End Namespace
