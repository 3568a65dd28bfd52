' Turns manufacture lines into a flat list of material nodes. Each engine serves one shared call.
' InitRecords sends the lines to the [ic].[getManufactureMaterials] procedure and makes a node per
' returned row, registered in nodeTable by key. The row-based ConfigureNodes links nodes to
' parents found in that table, and the filtering ConfigureNodes walks the trees and picks nodes by
' tree level, stock or returnability. productLocationUsed carries the quantity already taken per
' product and location, and a caller can pass it in so several calls draw on the same stock.
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Transaction

  Friend NotInheritable Class ManufactureMaterialNodeEngine
    Implements IDisposable

#Region " MaterialTableParam "

    ''' <summary>
    ''' One row of the table-valued parameter; the field order matches the columns InitRecords
    ''' declares.
    ''' </summary>
    Public Class MaterialTableParam
      Public ReadOnly Property LineId() As Integer = 0
      Public ReadOnly Property LineNo() As Integer = 0
      Public ReadOnly Property AssemblyId() As Integer = 0
      Public ReadOnly Property LocationId() As Integer = 0
      Public ReadOnly Property BaseQuantity() As Decimal = 0

      Public Sub New(ByVal lineId As Integer, ByVal lineNo As Integer, ByVal assemblyId As Integer, ByVal locationId As Integer, ByVal baseQuantity As Decimal)
        Me._LineId = lineId
        Me._LineNo = lineNo
        Me._AssemblyId = assemblyId
        Me._LocationId = locationId
        Me._BaseQuantity = baseQuantity

      End Sub

    End Class

#End Region

#Region " Declarations "

    ''' <summary>
    ''' All nodes read by this engine, keyed by NodeKey. Hashtable.Add throws on a repeated key, so
    ''' two rows with the same line and component id fail the call.
    ''' </summary>
    Private nodeTable As New Hashtable
    ''' <summary>
    ''' Decimal total taken per ProductLocationKey; a missing key reads as Nothing and counts as
    ''' zero.
    ''' </summary>
    Private productLocationUsed As New Hashtable
    Private nodes As New List(Of ManufactureMaterialNode)
    Private disposedValue As Boolean

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' A table passed in is updated in place, so the caller sees the totals after the call.
    ''' </summary>
    Friend Shared Function GenerateMaterials(ByVal sourceData As List(Of MaterialTableParam), ByVal level As Integer, ByVal returnMode As Boolean, Optional ByVal productLocationUsed As Hashtable = Nothing) As List(Of ManufactureMaterialNode)
      Using engine = New ManufactureMaterialNodeEngine
        engine.productLocationUsed = If(productLocationUsed Is Nothing, New Hashtable, productLocationUsed)
        Return engine.ConfigureNodes(sourceData, level, returnMode)
      End Using
    End Function

    ''' <summary>
    ''' Registers the root holding key first, so a row whose parent key equals key links under it.
    ''' Other top-level rows go straight into its child list. The result is filtered at level -1,
    ''' and toLowest first flattens it to non-assembly components.
    ''' </summary>
    Friend Shared Function ExplodeNode(ByVal key As NodeKey, ByVal assemblyId As Integer, ByVal quantity As Decimal, ByVal lineId As Integer, ByVal locationId As Integer, ByVal parentComponentId As String, ByVal toLowest As Boolean, ByVal returnMode As Boolean) As List(Of ManufactureMaterialNode)
      Using engine = New ManufactureMaterialNodeEngine
        Dim node = New ManufactureMaterialNode(key)
        engine.nodeTable.Add(key, node)
        engine.ConfigureNodes(node.Nodes, assemblyId, quantity, lineId, locationId, parentComponentId, returnMode)
        Return engine.ConfigureNodes(New List(Of ManufactureMaterialNode), If(toLowest, node.ExplodeToLowest, node.Nodes), -1, returnMode)
      End Using
    End Function

#End Region

#Region " Nodes Records "

    Private Function ConfigureNodes(ByVal sourceData As List(Of MaterialTableParam), ByVal Level As Integer, ByVal returnMode As Boolean) As List(Of ManufactureMaterialNode)

      Dim nodeList = InitRecords(sourceData, returnMode)
      Dim orphanNodes As New List(Of ManufactureMaterialNode)

      'Create a tree for all returned records
      For Each node In nodeList
        ' Rows with no parent id, or whose parent is not in nodeTable, become roots. Linking
        ' starts only after every row is read, so row order does not matter.
        If String.IsNullOrWhiteSpace(node.AssemblyParentComponentId) Then
          orphanNodes.Add(node)
        Else
          Dim parent = TryCast(nodeTable(New NodeKey(node.LineId, node.AssemblyParentComponentId)), ManufactureMaterialNode)
          If parent Is Nothing Then
            orphanNodes.Add(node)
          Else
            parent.AddNode(node)
          End If
        End If
      Next

      Return ConfigureNodes(New List(Of ManufactureMaterialNode), orphanNodes, Level, returnMode)

    End Function

    Private Function ConfigureNodes(ByVal nodes As List(Of ManufactureMaterialNode), ByVal assemblyId As Integer, ByVal quantity As Decimal, ByVal lineId As Integer, ByVal locationId As Integer, ByVal parentComponentId As String, ByVal returnMode As Boolean) As List(Of ManufactureMaterialNode)

      Dim nodeList = InitRecords(New List(Of MaterialTableParam) From {New MaterialTableParam(lineId, 0, assemblyId, locationId, quantity)}, returnMode, parentComponentId)

      For Each node In nodeList
        If String.IsNullOrWhiteSpace(node.AssemblyParentComponentId) Then
          ' Added without AddNode, so ParentNode stays Nothing.
          nodes.Add(node)
        Else
          Dim parent = TryCast(nodeTable(New NodeKey(node.LineId, node.AssemblyParentComponentId)), ManufactureMaterialNode)
          If parent Is Nothing Then
            nodes.Add(node)
          Else
            parent.AddNode(node)
          End If
        End If
      Next

      Return nodes

    End Function

    Private Function InitRecords(ByVal sourceData As List(Of MaterialTableParam), ByVal returnMode As Boolean, Optional ByVal parentComponentId As String = "") As List(Of ManufactureMaterialNode)

      Dim nodeList As New List(Of ManufactureMaterialNode)

      'POPULATE THE NODES
      Using tvp As New DataTable

        ' Rows are added by position, so the column order must match the values in the loop below.
        tvp.Columns.Add("LineId", GetType(Int32))
        tvp.Columns.Add("LineNo", GetType(Int32))
        tvp.Columns.Add("AssemblyId", GetType(Int32))
        tvp.Columns.Add("LocationId", GetType(Int32))
        tvp.Columns.Add("BaseQuantity", GetType(Decimal))

        For Each item In sourceData
          tvp.Rows.Add(item.LineId, item.LineNo, item.AssemblyId, item.LocationId, item.BaseQuantity)
        Next

        Using mgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

          Using cmd = mgr.Connection.CreateCommand

            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "[ic].[getManufactureMaterials]"

            cmd.Parameters.AddWithValue("@ManufactureLines", tvp)

            Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
              Do While edr.Read
                Dim node As New ManufactureMaterialNode(edr, parentComponentId, returnMode)
                nodeList.Add(node)
                nodeTable.Add(node.NodeKey, node)
              Loop
            End Using

          End Using

        End Using

      End Using

      Return nodeList

    End Function

#End Region

#Region " Nodes Configuration "

    ''' <summary>
    ''' Walks the trees depth-first and appends chosen nodes to filteredNodes. When a node is not
    ''' chosen, the walk goes into its children, so components are listed in place of the assembly;
    ''' a childless node that is not chosen is dropped. Level -1 selects by stock, and any other
    ''' level selects by TreeLevel.
    ''' </summary>
    Private Function ConfigureNodes(ByVal filteredNodes As List(Of ManufactureMaterialNode), ByVal nodes As List(Of ManufactureMaterialNode), ByVal Level As Integer, ByVal returnMode As Boolean) As List(Of ManufactureMaterialNode)

      For Each node In nodes

        ' Read before this node adds its own quantity, so it covers only nodes handled earlier in
        ' the walk.
        Dim usedQuantity = If(productLocationUsed(node.GetBalancesKey) Is Nothing, Decimal.Zero, CType(productLocationUsed(node.GetBalancesKey), Decimal))

        ' Return mode at level -1 ignores stock. A non-returnable node is skipped with its
        ' subtree, and ExplodeOnReturn replaces a node with its returnable descendants.
        If returnMode AndAlso Level = -1 Then

          If node.Returnable Then
            If Not node.ExplodeOnReturn Then
              filteredNodes.Add(node)
            Else
              ConfigureNodes(filteredNodes, node.Nodes, Level, returnMode)
            End If
          End If

        Else

          ' Stock mode takes a node whose free stock (available minus used) covers it, or that
          ' cannot be made on demand, or that may go negative. Level mode takes nodes at the level
          ' and non-assemblies above it.
          If (Level = -1 AndAlso (node.Quantity <= (node.QuantityAvailable - usedQuantity) OrElse Not node.ManufactureOnDemand OrElse node.AllowNegativeStock)) OrElse _
             (Level <> -1 AndAlso (node.TreeLevel = Level OrElse (node.TreeLevel < Level AndAlso Not node.IsAssembly))) Then

            filteredNodes.Add(node)

            If productLocationUsed.ContainsKey(node.GetBalancesKey) Then
              productLocationUsed(node.GetBalancesKey) = CType(productLocationUsed(node.GetBalancesKey), Decimal) + node.Quantity
            Else
              productLocationUsed.Add(node.GetBalancesKey, node.Quantity)
            End If

            ' Becomes the free stock this node saw, before its own quantity.
            node.QuantityAvailable = node.QuantityAvailable - usedQuantity

          Else

            'Node quantity is made up of available stock quantity + manufacture on demand quantity
            If node.Quantity > Decimal.Zero AndAlso (node.QuantityAvailable - usedQuantity) > Decimal.Zero Then
              ' Partial stock case: for Quantity 10, QuantityAvailable 6 and used 2, free stock is
              ' 4 and newQuantity is 6. SplitNode(6) copies the children at 0.6 for the built
              ' part, and AdjustQuantity(4) scales this subtree to 0.4, which is taken from stock.
              ' At any level other than -1 this test fails and the node is opened.
              If (node.Quantity > (node.QuantityAvailable - usedQuantity)) AndAlso (node.ManufactureOnDemand AndAlso Not node.AllowNegativeStock AndAlso Level = -1) Then
                'Available stock quantity leg
                Dim newQuantity = node.Quantity - (node.QuantityAvailable - usedQuantity)
                Dim splitNodeList = node.SplitNode(newQuantity)
                node.AdjustQuantity(node.Quantity - newQuantity)
                filteredNodes.Add(node)

                If productLocationUsed.ContainsKey(node.GetBalancesKey) Then
                  productLocationUsed(node.GetBalancesKey) = CType(productLocationUsed(node.GetBalancesKey), Decimal) + node.Quantity
                Else
                  productLocationUsed.Add(node.GetBalancesKey, node.Quantity)
                End If

                node.QuantityAvailable = node.QuantityAvailable - usedQuantity
                'Manufactured on demand leg
                ConfigureNodes(filteredNodes, splitNodeList, Level, returnMode)
              Else
                ConfigureNodes(filteredNodes, node.Nodes, Level, returnMode)
              End If
            Else
              ' With zero quantity or no free stock, the whole node is built from its children.
              ConfigureNodes(filteredNodes, node.Nodes, Level, returnMode)
            End If

          End If

        End If

      Next

      Return filteredNodes

    End Function

#End Region

#Region " Private Constructors "

    Private Sub New()
    End Sub

#End Region

#Region " IDisposable Implementation "

    ''' <summary>
    ''' Drops only the engine's references; nodes already returned stay reachable through the
    ''' caller's list.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
      If Not Me.disposedValue Then
        nodeTable = Nothing
        productLocationUsed = Nothing
        nodes = Nothing
      End If
      Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
    End Sub

#End Region

  End Class

End Namespace
