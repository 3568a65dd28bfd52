' Keeps the ordered lines of a service action template, where each line is an IC, GL or LB subtype
' picked from its line type. New lines are built from the previous line, and a line whose LineType
' changes is rebuilt as the matching subtype in the same position. Insert and remove mark every
' line from the touched position to the end as dirty. Loading builds the list row by row from a
' reader, with list-changed events turned off while it runs.
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Entity
Imports Calvefen.Vision.Platform.Tax

Namespace Service

<Serializable>
Public NotInheritable Class ServiceActionTemplateLineList
    Inherits CalvefenBusinessListBase(Of ServiceActionTemplateLineList, ServiceActionTemplateLine)

#Region "Parent Properties"

    ''' <summary>
    ''' Returns Nothing when the list has no parent or the parent is not a ServiceActionTemplate.
    ''' </summary>
    Public ReadOnly Property RootParent As ServiceActionTemplate
        Get
            Return TryCast(Parent, ServiceActionTemplate)
        End Get
    End Property

#End Region

    'Fix Csla Bug with ApplyEdit()
    Protected Overrides Sub RemoveItem(index As Integer)
        ' Removing index 1 from four lines marks the lines that are now at positions 1 and 2
        ' dirty.
        MyBase.RemoveItem(index)
        For i As Integer = index To Me.Count - 1
            If Not Me(i).IsDirty Then
                Me(i).MarkAsDirty()
            End If
        Next
    End Sub
    Protected Overrides Sub InsertItem(index As Integer, item As ServiceActionTemplateLine)
        MyBase.InsertItem(index, item)
        ' When events are off, as during the type swap in OnListChanged, the lines after the
        ' insert point are not marked dirty here.
        If RaiseListChangedEvents Then
            For i As Integer = index To Me.Count - 1
                If Not Me(i).IsDirty Then
                    Me(i).MarkAsDirty()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Used by data binding: an empty list starts with an LB line, and otherwise the new line
    ''' copies the last line's type, so after an IC line another IC line is added.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
        If Me.Count = 0 Then
            Return AddNew(ServiceLineType.LB)
        Else
            Return AddNew(Me.Last.LineType)
        End If
    End Function

    <Obsolete("Use altentative AddNew method that accepts parameter")>
    Public Shadows Function AddNew() As ServiceActionTemplateLine
        ' Unlike AddNewCore, this overload always creates an IC line, even when the list is empty.
        Return AddNew(ServiceLineType.IC)
    End Function
    Public Shadows Function AddNew(type As ServiceLineType) As ServiceActionTemplateLine

        Dim line As ServiceActionTemplateLine

        Select Case type
            Case ServiceLineType.IC
                ' Gets the current last line, or Nothing when the list is empty.
                line = ICServiceActionTemplateLine.GetObject(Me.LastOrDefault)

            Case ServiceLineType.GL
                line = GLServiceActionTemplateLine.GetObject(Me.LastOrDefault)

            ' Any type other than IC or GL falls here and produces an LB line.
            Case Else ' ServiceLineType.LB
                line = LBServiceActionTemplateLine.GetObject(Me.LastOrDefault)

        End Select

        Add(line)

        ' While events are suppressed, this call still tells listeners about the new line at its
        ' final index.
        If Not RaiseListChangedEvents Then OnListChanged(New ListChangedEventArgs(ListChangedType.ItemAdded, Count - 1))

        line.RunLineValidationRefreshRules()

        Return line

    End Function

    Protected Overrides Sub OnListChanged(ByVal e As ListChangedEventArgs)
        MyBase.OnListChanged(e)
        If e.ListChangedType = ListChangedType.ItemChanged _
            AndAlso e.PropertyDescriptor IsNot Nothing AndAlso e.PropertyDescriptor.Name = "LineType" Then
            ' Turns off list-changed events so that the RemoveAt and InsertItem calls below do not
            ' re-enter this handler.
            Me.RaiseListChangedEvents = False
            Dim oldLine As ServiceActionTemplateLine = Me(e.NewIndex)

            ' The line keeps its position, and the old object is passed to the new subtype's
            ' factory.
            Select Case Me(e.NewIndex).LineType
                Case ServiceLineType.IC
                    Me.RemoveAt(e.NewIndex)
                    Me.InsertItem(e.NewIndex, (ICServiceActionTemplateLine.GetObject(oldLine)))

                Case ServiceLineType.LB
                    Me.RemoveAt(e.NewIndex)
                    Me.InsertItem(e.NewIndex, (LBServiceActionTemplateLine.GetObject(oldLine)))

                Case ServiceLineType.GL
                    Me.RemoveAt(e.NewIndex)
                    Me.InsertItem(e.NewIndex, (GLServiceActionTemplateLine.GetObject(oldLine)))

            End Select

            Me(e.NewIndex).RunLineValidationRefreshRules()
            Me.RaiseListChangedEvents = True
        End If
    End Sub

    Friend Function ContainsDeleted() As Boolean
        ' Counts only removed lines that had already been saved; a new line that was added and
        ' then removed does not count.
        Return DeletedList.Any(Function(obj) Not obj.IsNew)
    End Function

#Region "Factory Methods"

    Private Sub New()
        'Require Factory Methods'
    End Sub

    Friend Shared Function NewList() As ServiceActionTemplateLineList
        Return DataPortal.CreateChild(Of ServiceActionTemplateLineList)()
    End Function

    Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As ServiceActionTemplateLineList
        Return DataPortal.FetchChild(Of ServiceActionTemplateLineList)(edr)
    End Function

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        RaiseListChangedEvents = False
        While edr.Read
            ' A row whose type is not IC, LB or GL matches no case below and is skipped.
            Dim lineType = edr.GetEnum(Of ServiceLineType)("ServiceActionLineTypeId")

            Select Case lineType
                Case ServiceLineType.IC
                    Add(ICServiceActionTemplateLine.GetObject(edr))

                Case ServiceLineType.LB
                    Add(LBServiceActionTemplateLine.GetObject(edr))

                Case ServiceLineType.GL
                    Add(GLServiceActionTemplateLine.GetObject(edr))
            End Select

        End While
        RaiseListChangedEvents = True
    End Sub

#End Region

End Class
End Namespace
