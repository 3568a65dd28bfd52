' Fixed list of five scheduler statuses built in code without a database, each with its own brush.
' GetDefaultList runs DataPortal_Fetch, which adds the statuses in id order and locks the list.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    <Serializable>
    Public NotInheritable Class SchedulerStatusInfoList
        Inherits CalvefenReadOnlyListBase(Of SchedulerStatusInfoList, SchedulerStatusInfo)

#Region "Properties"

        Public Shared Function GetDefaultList() As SchedulerStatusInfoList

            Return DataPortal.Fetch(Of SchedulerStatusInfoList)()

        End Function

#End Region

#Region "Constructors"

        Private Sub New()

            'do not allow a public constructor

        End Sub

#End Region

#Region "Provider Methods"

        Private Sub DataPortal_Fetch()

            ' Opened and muted so the Adds succeed without raising events, then locked again.
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' Ids run 0 to 4. Tentative and Working Elsewhere use hatch brushes that draw their
            ' colour over white, and the others use solid fills; each call creates new brush
            ' objects.
            Add(SchedulerStatusInfo.GetObject(0, New SolidBrush(Color.White), "Free", "&Free"))
            Add(SchedulerStatusInfo.GetObject(1, New HatchBrush(HatchStyle.WideUpwardDiagonal, Color.FromArgb(74, 135, 226), Color.White), "Tentative", "&Tentative"))
            Add(SchedulerStatusInfo.GetObject(2, New SolidBrush(Color.FromArgb(74, 135, 226)), "Busy", "&Busy"))
            Add(SchedulerStatusInfo.GetObject(3, New SolidBrush(Color.FromArgb(128, 0, 128)), "Out Of Office", "&Out Of Office"))
            Add(SchedulerStatusInfo.GetObject(4, New HatchBrush(HatchStyle.Percent75, Color.FromArgb(147, 123, 209), Color.White), "Working Elsewhere", "&Working Elsewhere"))

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region


    End Class

End Namespace
