' Holds an allocated quantity for one product and location as an immutable value, readable through
' IAllocatedStockListLine. Instances are made only by NewObject, because the constructor is
' private and the properties are read-only.
Imports System.Data.Common
Imports Calvefen.Vision.Platform.Core

Namespace Inventory.Transaction
    Public Class AllocatedStockListLine
        Implements IAllocatedStockListLine

        Private _location As Integer = 0
        Public ReadOnly Property Location() As Integer Implements IAllocatedStockListLine.Location
            Get
                Return _location
            End Get
        End Property

        Private _product As Integer = 0
        Public ReadOnly Property Product() As Integer Implements IAllocatedStockListLine.Product
            Get
                Return _product

            End Get
        End Property

        Private _allocated As Decimal

        Public ReadOnly Property Allocated() As Decimal Implements IAllocatedStockListLine.Allocated
            Get
                Return _allocated
            End Get
        End Property

        Private Sub New()
            ' Prevent use of new
        End Sub

#Region " Factory Methods "

        ''' <summary>
        ''' The object initializer sets the private fields directly, since no setters exist, and the
        ''' caller receives the interface rather than the class.
        ''' </summary>
        Public Shared Function NewObject(product As Integer, location As Integer, allocated As Decimal) As IAllocatedStockListLine
            Return New AllocatedStockListLine() With {._product = product, ._location = location, ._allocated = allocated}
        End Function

#End Region

    End Class
End Namespace
