' Holds one read-only row that pairs a product with a unit of measure, together with whether that
' pairing can be sold or purchased. The list class calls GetObject once per reader row. The data
' portal then runs Child_Fetch, which copies the named columns into the registered properties with
' LoadProperty. Each public getter reads its value back with ReadProperty, so no value changes
' after the fetch.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Import

Namespace Export
  ''' <summary>
  ''' Item List Record
  ''' </summary>
  Public Class ProductUnitOfMeasureExportInfo
    Inherits CalvefenReadOnlyBase(Of ProductUnitOfMeasureExportInfo)


#Region " Business Methods & Properties "

    ''' <summary>
    ''' Overrides the base Id so that each row is keyed by the ProductUnitOfMeasureId column loaded
    ''' in Child_Fetch.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Int32
      Get
        Return ReadProperty(_IdProperty)
      End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)

    Public ReadOnly Property ProductCode() As String
      Get
        Return ReadProperty(_ProductCodeProperty)
      End Get
    End Property
    Private Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCode)

    Public ReadOnly Property ProductDescription As String
      Get
        Return ReadProperty(_ProductDescriptionProperty)
      End Get
    End Property
    Private Shared ReadOnly _ProductDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductDescription)

    Public ReadOnly Property UnitOfMeasure As String
      Get
        Return ReadProperty(_UnitOfMeasureCodeProperty)
      End Get
    End Property
    ''' <summary>
    ''' The UnitOfMeasure property holds the code, loaded from the UnitOfMeasureCode column, while
    ''' the lambda registers it under the name UnitOfMeasure.
    ''' </summary>
    Private Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasure)

    Public ReadOnly Property UnitOfMeasureDescription As String
      Get
        Return ReadProperty(_UnitOfMeasureDescriptionProperty)
      End Get
    End Property
    Private Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)

    Public ReadOnly Property CanSell As Boolean
      Get
        Return ReadProperty(_CanSellProperty)
      End Get
    End Property
    Private Shared ReadOnly _CanSellProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanSell)

    Public ReadOnly Property CanPurchase As Boolean
      Get
        Return ReadProperty(_CanPurchaseProperty)
      End Get
    End Property
    Private Shared ReadOnly _CanPurchaseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanPurchase)

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Public parameterless constructor that does no setup, since all state comes from Child_Fetch.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Passes the reader to the data portal as a child fetch, so the caller must already have moved
    ''' it onto a row with Read.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductUnitOfMeasureExportInfo

      Return DataPortal.FetchChild(Of ProductUnitOfMeasureExportInfo)(dr)

    End Function

#End Region

#Region "Data Access Methods"

    ''' <summary>
    ''' Reads each value by column name, so the query result must contain every one of these column
    ''' names with matching integer, string or boolean types.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

      With edr
        LoadProperty(_IdProperty, .GetInteger("ProductUnitOfMeasureId"))
        LoadProperty(_ProductCodeProperty, .GetString("ProductCode"))
        LoadProperty(_ProductDescriptionProperty, .GetString("ProductDescription"))
        LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
        LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
        ' Both flags are loaded as plain booleans.
        LoadProperty(_CanSellProperty, .GetBoolean("CanSell"))
        LoadProperty(_CanPurchaseProperty, .GetBoolean("CanPurchase"))
      End With
    End Sub

#End Region


  End Class
End Namespace
