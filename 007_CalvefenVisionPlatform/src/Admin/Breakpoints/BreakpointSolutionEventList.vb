Imports System.Reflection
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin.Breakpoints

    <Serializable()> _
    Public Class BreakpointSolutionEventList
        Inherits CalvefenBusinessListBase(Of BreakpointSolutionEventList, BreakpointSolutionEvent)

#Region " Methods "

        Public Function GetCodeToBuild() As Dictionary(Of String, String)
            Dim eventsToBuild = (From obj As BreakpointSolutionEvent In Me _
                                Where obj.Active AndAlso obj.HasCode _
                                Select obj)

            ' Keyed by EventFileName, which is the event name alone. Two active events with the
            ' same name in different modules make ToDictionary throw ArgumentException.
            Return eventsToBuild.ToDictionary(Function(obj) obj.EventFileName, Function(obj) obj.Code)
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As BreakpointSolutionEventList
            Return DataPortal.FetchChild(Of BreakpointSolutionEventList)(edr)
        End Function

        ''' <summary>
        ''' Stored events come first. Events from BreakpointHelper are then added only when no
        ''' stored event matches their "Module.Category.Event" key, so each event appears once.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            'fetch the currently persisted solution events
            Dim seObject As BreakpointSolutionEvent
            While edr.Read
                seObject = BreakpointSolutionEvent.GetObject(edr)
                If seObject.MethodSignature <> String.Empty Then
                    Add(seObject)
                End If
            End While

            'loop thru the available breakpoint events in the solution:
            'if there is not a currently persisted event record for the current default breakpoint then
            'add it to the list
            For Each eventInformation As KeyValuePair(Of String, EventInfo) In BreakpointHelper.BreakpointEvents
                If Not Me.Any(Function(obj) _
                                    eventInformation.Key.Equals(String.Format("{0}.{1}.{2}", obj.ModuleName, obj.CategoryName, obj.EventName))) Then
                    'add the metadata that was built off the interface - it doesn't exist in the database
                    'its new!
                    Add(BreakpointSolutionEvent.GetObject _
                        (BreakpointHelper.GetModuleName(eventInformation.Key), _
                         BreakpointHelper.GetCategoryName(eventInformation.Key), _
                         eventInformation.Value))
                End If
            Next
        End Sub

#End Region

    End Class

End Namespace
