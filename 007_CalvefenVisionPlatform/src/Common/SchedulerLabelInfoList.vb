' Fixed list of four scheduler labels built in code without a database. GetDefaultList runs
' DataPortal_Fetch, which adds the entries and then locks the list.
Imports System.Drawing
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    <Serializable>
    Public NotInheritable Class SchedulerLabelInfoList
        Inherits CalvefenReadOnlyListBase(Of SchedulerLabelInfoList, SchedulerLabelInfo)

#Region "Properties"

        Public Shared Function GetDefaultList() As SchedulerLabelInfoList

            Return DataPortal.Fetch(Of SchedulerLabelInfoList)()

        End Function

#End Region


#Region "Constructors"

        Private Sub New()

            'do not allow a public constructor

        End Sub

#End Region

#Region "Provider Methods"

        Private Sub DataPortal_Fetch()

            ' Opened for writing and muted so the four Adds work and raise no events, then locked
            ' again.
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' Ids run 0 to 3 in list order; the ampersand in each menu caption marks the menu
            ' access key.
            Add(SchedulerLabelInfo.GetObject(0, Color.White, "None", "&None"))
            Add(SchedulerLabelInfo.GetObject(1, Color.FromArgb(255, 194, 190), "High", "&High"))
            Add(SchedulerLabelInfo.GetObject(2, Color.FromArgb(168, 213, 255), "Medium", "&Medium"))
            Add(SchedulerLabelInfo.GetObject(3, Color.FromArgb(193, 244, 156), "Low", "&Low"))

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region


    End Class

End Namespace
