' Builds read-only unit-of-measure records, each with an id and sell and purchase flags, from rows
' of a data reader through the CSLA child data portal. The list and its items share one reader:
' the list advances it row by row, and each item reads only the row the reader is on. A reader
' positioned before its first row therefore yields one item per remaining row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Enquiry

    <Serializable()>
    Public Class UnitOfMeasureInfo

        Inherits CalvefenReadOnlyBase(Of UnitOfMeasureInfo)

#Region " Business Methods "
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Overrides the base Id; its value comes from the UnitOfMeasureId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return (GetProperty(_IdProperty))
            End Get
        End Property

        Private Shared ReadOnly _CanSellProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanSell)

        Public ReadOnly Property CanSell() As Boolean
            Get
                Return GetProperty(_CanSellProperty)
            End Get
        End Property

        Private Shared ReadOnly _CanPurchaseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanPurchase)

        Public ReadOnly Property CanPurchase() As Boolean
            Get
                Return GetProperty(_CanPurchaseProperty)
            End Get
        End Property
#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Keeping the constructor private leaves creation to the data portal through the factory
        ''' methods.
        ''' </summary>
        Private Sub New()
            'Require use of factory methods.
        End Sub
        ''' <summary>
        ''' Reads only the current row, so the caller must already have called Read and got True.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader) As UnitOfMeasureInfo
            Return DataPortal.FetchChild(Of UnitOfMeasureInfo)(edr)
        End Function
#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_CanSellProperty, .GetBoolean("CanSell"))
                LoadProperty(_CanPurchaseProperty, .GetBoolean("CanPurchase"))
            End With
        End Sub
#End Region

    End Class

    <Serializable()>
    Public Class UnitOfMeasureInfoList
        Inherits CalvefenReadOnlyListBase(Of UnitOfMeasureInfoList, UnitOfMeasureInfo)

#Region " Factory Methods "
        Private Sub New()
            'Require use of factory methods.
        End Sub

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As UnitOfMeasureInfoList
            Return DataPortal.FetchChild(Of UnitOfMeasureInfoList)(edr)
        End Function
#End Region

#Region " Data Access "
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' The list is unlocked so Add can run during loading, and change events are held back
            ' for the bulk add; both are restored after the loop.
            IsReadOnly = False
            RaiseListChangedEvents = False
            ' A reader with no rows left gives an empty list.
            While edr.Read
                Add(UnitOfMeasureInfo.GetObject(edr))
            End While
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub
#End Region

    End Class

End Namespace
