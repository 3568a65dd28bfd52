Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

    ''' <summary>
    ''' Suggested order lines of one suggested order header. Lines are added by the header list's
    ''' fetch, or cut from one header and pasted onto another.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class PurchaseOrderLineSuggestList
        Inherits CalvefenBusinessListBase(Of PurchaseOrderLineSuggestList, PurchaseOrderLineSuggest)

#Region " Parent References "

        Public ReadOnly Property HeaderParent() As PurchaseOrderHeaderSuggest
            Get
                Return TryCast(Parent, PurchaseOrderHeaderSuggest)
            End Get
        End Property

        Public ReadOnly Property RootParent() As PurchaseOrderSuggest
            Get
                Return If(HeaderParent Is Nothing, Nothing, HeaderParent.RootParent)
            End Get
        End Property

#End Region

#Region " Business Methods "

        Friend Sub CheckRules(ByVal state As ValidationRuleState)
            Me.ToList().ForEach(Sub(obj) obj.CheckRules(state))
        End Sub

        Public Function HasSearchText(ByVal searchText As String) As Boolean
            Return Me.Any(Function(obj) obj.Contains(searchText))
        End Function

        ''' <summary>
        ''' The first line whose product code, description or supplier code holds the text, or Nothing.
        ''' </summary>
        Public Function SearchTextRecord(ByVal searchText As String) As PurchaseOrderLineSuggest
            Return Me.FirstOrDefault(Function(obj) obj.Contains(searchText))
        End Function

        ''' <summary>
        ''' Removes the lines with the given ids from this list and returns them.
        ''' </summary>
        Public Function CutItems(ByVal ids As List(Of Integer)) As List(Of PurchaseOrderLineSuggest)
            Dim cut As List(Of PurchaseOrderLineSuggest) = Me.Where(Function(obj) ids.Contains(obj.Id)).ToList
            Dim raiseEvents As Boolean = RaiseListChangedEvents
            Try
                RaiseListChangedEvents = False
                cut.ForEach(Sub(obj) Me.Remove(obj))
            Finally
                RaiseListChangedEvents = raiseEvents
            End Try
            Return cut
        End Function

        ''' <summary>
        ''' Adds lines taken from another header. Each line is repriced for this header's supplier
        ''' while it has no list parent, then added.
        ''' </summary>
        Public Sub PasteItems(ByVal lines As List(Of PurchaseOrderLineSuggest))
            Dim header As PurchaseOrderHeaderSuggest = HeaderParent
            Dim root As PurchaseOrderSuggest = RootParent
            For Each line As PurchaseOrderLineSuggest In lines
                If line.Parent IsNot Nothing Then DirectCast(line.Parent, PurchaseOrderLineSuggestList).Remove(line)
                line.RecalculateSupplier(root, header)
                Me.Add(line)
            Next
        End Sub

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory method
        End Sub

        Friend Shared Function GetNewList() As PurchaseOrderLineSuggestList
            Return DataPortal.CreateChild(Of PurchaseOrderLineSuggestList)()
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Create()
            MyBase.Child_Create()
        End Sub

#End Region

    End Class

End Namespace
