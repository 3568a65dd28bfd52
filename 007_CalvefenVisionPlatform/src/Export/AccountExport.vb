' Builds the account export by pairing the shared export base with the account info list and item
' types. It supplies an AccountImportBase as its matching import class. It also trims the exported
' column list so that Segment2 to Segment5 are kept only when their segment priority level is
' marked active.
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Import
Imports Calvefen.Vision.Platform.Core

Namespace Export
    <Serializable()> Public Class AccountExport
        Inherits CalvefenExportBase(Of AccountExportInfoList, AccountExportInfo)
        Public Sub New()
            MyBase.New()
        End Sub
#Region " Properties "
        Public Overrides ReadOnly Property ImportClass() As ImportBase
            Get
                Return New AccountImportBase()
            End Get
        End Property
        Public Overrides ReadOnly Property ExportProperties() As System.Collections.Generic.List(Of String)
            Get
                Dim fields As List(Of String) = MyBase.ExportProperties
                ' The segment options are read again on every access of this property, so a change
                ' to a level's Active flag shows up the next time the column list is requested.
                Dim segmentOptionsList As SegmentOptionInfoList = SegmentOptionInfoList.GetList

                ' Each inactive level removes its own column name. If the name is not in the list,
                ' List.Remove returns False and leaves the list unchanged, so a missing segment
                ' column is harmless.
                If segmentOptionsList.GetItem(Segment.SegmentPriorityLevel.Level2).Active = False Then
                    fields.Remove("Segment2")
                End If
                If segmentOptionsList.GetItem(Segment.SegmentPriorityLevel.Level3).Active = False Then
                    fields.Remove("Segment3")
                End If
                If segmentOptionsList.GetItem(Segment.SegmentPriorityLevel.Level4).Active = False Then
                    fields.Remove("Segment4")
                End If
                If segmentOptionsList.GetItem(Segment.SegmentPriorityLevel.Level5).Active = False Then
                    fields.Remove("Segment5")
                End If
                ' The trimmed list is stored in the backing field as well as returned.
                _ExportProperties = fields
                Return _ExportProperties
            End Get
        End Property
#End Region
    End Class
End Namespace
