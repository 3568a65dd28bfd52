' Holds one line of a manufacture bill of materials as a tree node. A node is read from a data
' reader row, linked to its children, and then copied, scaled, split, merged or flattened.
' Quantities are kept rounded to four decimal places. The scaling helpers apply one ratio to the
' whole subtree, so components stay in proportion to their parent. Every copy goes through the
' private copying constructor, which takes all row fields, including the node key, and starts with
' an empty child list.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Inventory.Transaction

  Friend NotInheritable Class ManufactureMaterialNode

#Region " Public Properties "

    ''' <summary>
    ''' Kept in the order children are added; the constructors create it empty.
    ''' </summary>
    Public ReadOnly Property Nodes() As List(Of ManufactureMaterialNode)
    Public Property ParentNode() As ManufactureMaterialNode
    Public Property TreeLevel() As Integer
    Public Property NodeKey() As NodeKey
    Public ReadOnly Property LineId() As Integer
    Public ReadOnly Property Product() As Integer
    Public Property Quantity() As Decimal
    Public ReadOnly Property Location() As Integer
    Public ReadOnly Property UnitOfMeasure() As Integer
    Public Property QuantityAvailable() As Decimal
    Public Property ItemType() As ComponentItemType
    Public Property IsAssembly() As Boolean
    Public Property Returnable() As Boolean
    Public Property ManufactureOnDemand() As Boolean
    Public Property ExplodeOnReturn() As Boolean
    Public Property AllowNegativeStock() As Boolean
    Public ReadOnly Property UnitOfMeasureFactor() As Decimal
    Public ReadOnly Property AssemblyId() As Integer
    Public ReadOnly Property AssemblyComponentId() As String
    Public ReadOnly Property AssemblyParentComponentId() As String

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Appends without a duplicate check and overwrites any earlier parent, so a node added under a
    ''' second parent also stays in the first parent's list.
    ''' </summary>
    Public Sub AddNode(ByVal childNode As ManufactureMaterialNode)
      Me.Nodes.Add(childNode)
      childNode.ParentNode = Me
    End Sub

#End Region

#Region " Friend Functions "

    ''' <summary>
    ''' Builds a new key on each call; the engine totals used stock under this key.
    ''' </summary>
    Friend Function GetBalancesKey() As ProductLocationKey
      Return New ProductLocationKey(Me.Product, Me.Location)
    End Function

#End Region

#Region " Friend Methods "

    ''' <summary>
    ''' Adds another tree's quantities into this tree node by node. Children are matched by index,
    ''' so both trees need the same shape, such as copies from CopyNode or SplitNode of one source;
    ''' a shorter child list here raises an out-of-range error.
    ''' </summary>
    Friend Sub Aggregate(ByVal node As ManufactureMaterialNode)
      AggregateChildNodes(node, Me)
    End Sub

    Private Sub AggregateChildNodes(ByVal node As ManufactureMaterialNode, ByVal newNode As ManufactureMaterialNode)
      newNode.Quantity += node.Quantity
      For i = 0 To node.Nodes.Count - 1
        AggregateChildNodes(node.Nodes(i), newNode.Nodes(i))
      Next
    End Sub

    ''' <summary>
    ''' Scales this node to SplitQuantity and every descendant by the same ratio. For Quantity 10
    ''' and SplitQuantity 4 the ratio is 0.4, so a child of 25 becomes 10. A zero Quantity makes the
    ''' division throw.
    ''' </summary>
    Friend Sub AdjustQuantity(ByVal SplitQuantity As Decimal)
      AdjustChildNodes(Me, (SplitQuantity / Me.Quantity))
    End Sub

    Private Sub AdjustChildNodes(ByVal node As ManufactureMaterialNode, ByVal quantityRatio As Double)
      node.Quantity = Decimal.Round((node.Quantity * quantityRatio), 4, MidpointRounding.AwayFromZero)
      For Each child In node.Nodes
        AdjustChildNodes(child, quantityRatio)
      Next
    End Sub

    ''' <summary>
    ''' Deep copy at ratio 1. The top copy keeps the source's ParentNode, while AddNode links each
    ''' copied descendant to its copied parent.
    ''' </summary>
    Friend Function CopyNode() As ManufactureMaterialNode
      Dim newNode = New ManufactureMaterialNode(Me, 1)
      CopyNode(Me, newNode)
      Return newNode
    End Function

    Private Sub CopyNode(ByVal node As ManufactureMaterialNode, ByVal newNode As ManufactureMaterialNode)
      For Each child In node.Nodes
        Dim newChildNode = New ManufactureMaterialNode(child, 1)
        newNode.AddNode(newChildNode)
        CopyNode(child, newChildNode)
      Next
    End Sub

    ''' <summary>
    ''' Returns scaled copies of this node's children, not of the node itself, each with its subtree
    ''' copied, and leaves the original untouched. For Quantity 10 and SplitQuantity 6, every copy
    ''' is 0.6 of its source. The top copies still name this node as ParentNode.
    ''' </summary>
    Friend Function SplitNode(ByVal SplitQuantity As Decimal) As List(Of ManufactureMaterialNode)
      Dim splitQuantityRatio As Double = SplitQuantity / Me.Quantity
      Dim newNodes = New List(Of ManufactureMaterialNode)
      For Each child In Me.Nodes
        Dim newChildNode = New ManufactureMaterialNode(child, splitQuantityRatio)
        AddChildNodes(child, newChildNode, splitQuantityRatio)
        newNodes.Add(newChildNode)
      Next
      Return newNodes
    End Function

    Private Sub AddChildNodes(ByVal node As ManufactureMaterialNode, ByVal newNode As ManufactureMaterialNode, ByVal quantityRatio As Double)
      For Each child In node.Nodes
        Dim newChildNode = New ManufactureMaterialNode(child, quantityRatio)
        newNode.AddNode(newChildNode)
        AddChildNodes(child, newChildNode, quantityRatio)
      Next
    End Sub

    ''' <summary>
    ''' Returns the existing non-assembly descendants in depth-first order, not copies, and leaves
    ''' out this node. An assembly with no children adds nothing.
    ''' </summary>
    Friend Function ExplodeToLowest() As List(Of ManufactureMaterialNode)
      Dim newList As New List(Of ManufactureMaterialNode)
      ExplodeToLowest(newList, Me.Nodes)
      Return newList
    End Function

    Private Sub ExplodeToLowest(ByVal newList As List(Of ManufactureMaterialNode), ByVal childNodes As List(Of ManufactureMaterialNode))
      For Each child In childNodes
        If child.IsAssembly Then
          ExplodeToLowest(newList, child.Nodes)
        Else
          newList.Add(child)
        End If
      Next
    End Sub

#End Region

#Region " Private Constructors "

    Private Sub New()
      _Nodes = New List(Of ManufactureMaterialNode)
      _ParentNode = Nothing
    End Sub

    ''' <summary>
    ''' Copies the data fields and scales Quantity by quantityRatio with four-place rounding;
    ''' callers rebuild the child list.
    ''' </summary>
    Private Sub New(ByVal node As ManufactureMaterialNode, ByVal quantityRatio As Double)
      _Nodes = New List(Of ManufactureMaterialNode)
      _ParentNode = Nothing
      _LineId = node.LineId
      _AssemblyComponentId = node.AssemblyComponentId
      _AssemblyParentComponentId = node.AssemblyParentComponentId
      _Product = node.Product
      _Location = node.Location
      _UnitOfMeasure = node.UnitOfMeasure
      _ItemType = node.ItemType
      _Quantity = Decimal.Round((node.Quantity * quantityRatio), 4, MidpointRounding.AwayFromZero)
      _TreeLevel = node.TreeLevel
      _IsAssembly = node.IsAssembly
      _ExplodeOnReturn = node.ExplodeOnReturn
      _ManufactureOnDemand = node.ManufactureOnDemand
      _Returnable = node.Returnable
      _AllowNegativeStock = node.AllowNegativeStock
      _QuantityAvailable = node.QuantityAvailable
      _ParentNode = node.ParentNode
      _NodeKey = node.NodeKey
    End Sub

    Friend Sub New(ByVal edr As ExtendedSafeDataReader, ByVal parentComponentId As String, ByVal returnMode As Boolean)
      _Nodes = New List(Of ManufactureMaterialNode)
      _ParentNode = Nothing

      ' Prefixes both ids with the caller's id and a dot: parent id 4 and row id 2 give 4.2. An
      ' empty or Nothing id adds no prefix.
      If Not String.IsNullOrEmpty(parentComponentId) Then
        parentComponentId = parentComponentId & "."
      End If

      _LineId = edr.GetInteger("LineId")
      _AssemblyComponentId = String.Format("{0}{1}", parentComponentId, edr.GetString("AssemblyComponentId"))
      _AssemblyParentComponentId = String.Format("{0}{1}", parentComponentId, edr.GetString("AssemblyParentComponentId"))
      _Product = edr.GetInteger("ProductId")
      _Location = edr.GetInteger("LocationId")
      _UnitOfMeasure = edr.GetInteger("UnitOfMeasureId")
      _ItemType = edr.GetEnum(Of ComponentItemType)("ComponentItemTypeId")
      ' returnMode reads the Quantity column; otherwise QuantityAndWastage is used.
      _Quantity = Decimal.Round(edr.GetDecimal(If(returnMode, "Quantity", "QuantityAndWastage")), 4, MidpointRounding.AwayFromZero)
      _TreeLevel = edr.GetInteger("TreeLevel")
      _IsAssembly = edr.GetBoolean("IsAssembly")
      _ManufactureOnDemand = edr.GetBoolean("CanManufactureOnDemand")
      _Returnable = edr.GetBoolean("Returnable")
      _ExplodeOnReturn = edr.GetBoolean("CanExplodeOnReturn")
      _AllowNegativeStock = edr.GetBoolean("AllowNegativeStock")
      _QuantityAvailable = Decimal.Round(edr.GetDecimal("QuantityAvailable"), 4, MidpointRounding.AwayFromZero)
      ' Pairs LineId with the prefixed id, which is the same pair the engine uses when it looks up
      ' a parent by LineId and AssemblyParentComponentId.
      _NodeKey = New NodeKey(Me.LineId, Me.AssemblyComponentId)
    End Sub

    ''' <summary>
    ''' Bare node with only a key and zero quantity, used as a root for other nodes.
    ''' </summary>
    Friend Sub New(ByVal key As NodeKey)
      _Nodes = New List(Of ManufactureMaterialNode)
      _ParentNode = Nothing
      _NodeKey = key
    End Sub

#End Region

  End Class

End Namespace
