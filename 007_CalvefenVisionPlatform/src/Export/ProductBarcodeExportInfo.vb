' Holds one product barcode export row as read-only properties: an identity, the barcode, the
' product code and description, the unit of measure code and description, and the location code
' and description. The list class calls GetObject for each reader row. FetchChild then runs
' Child_Fetch, which copies the columns into the registered properties.
Imports System.Reflection
Imports Csla
Imports Csla.Rules.CommonRules
Imports Csla.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Export

    <Serializable()> _
    Public Class ProductBarcodeExportInfo : Inherits CalvefenReadOnlyBase(Of ProductBarcodeExportInfo)


#Region " Attributes & Properties "

        ''' <summary>
        ''' Property names come from the lambdas. UnitOfMeasure and Location are registered under
        ''' those names, while their values come from the UnitOfMeasureCode and LocationCode
        ''' columns.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the export info identity
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Id and Barcode go through GetProperty, which applies the per-property read
                ' authorization check and gives the type's default to a caller who is denied
                ' access. The other properties use ReadProperty, which skips that check.
                Return GetProperty(_IdProperty)
            End Get

        End Property


        Private Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCode)
        Public ReadOnly Property ProductCode() As String
            Get
                Return ReadProperty(_ProductCodeProperty)
            End Get

        End Property

        Private Shared ReadOnly _ProductDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductDescription)
        Public ReadOnly Property ProductDescription() As String
            Get
                Return ReadProperty(_ProductDescriptionProperty)
            End Get

        End Property

        Private Shared ReadOnly _BarcodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Barcode)
        Public ReadOnly Property Barcode() As String
            Get
                Return GetProperty(_BarcodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Location)
        Public ReadOnly Property Location() As String
            Get
                Return ReadProperty(_LocationProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationDescription)
        Public ReadOnly Property LocationDescription() As String
            Get
                Return ReadProperty(_LocationDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasure)
        Public ReadOnly Property UnitOfMeasure() As String
            Get
                Return ReadProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return ReadProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

#End Region

#Region " Object Factory "

        ''' <summary>
        ''' Public so that FetchChild can construct the instance before it calls Child_Fetch.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region " Data Access "

        Friend Overloads Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductBarcodeExportInfo
            ' FetchChild marks the object as a child and hands the reader to Child_Fetch. The
            ' caller's Read loop must already have moved the reader onto a row.
            Return Csla.DataPortal.FetchChild(Of ProductBarcodeExportInfo)(dr)
        End Function

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Inside the With block, each .GetString or .GetInteger call reads from edr by column
            ' name, so the order of columns in the SELECT * result does not matter.
            With edr

                'NOTE: need to register the property in asceding order so that 
                '      the LoadProperty(Of Type)(PropertyDefinition,value) overload
                '      is able to return the null value for the types 
                '      since there is no default INDEX (0,1,2...etc) for Information properties

                LoadProperty(_IdProperty, .GetInteger("ProductBarcodeId"))
                ' LoadProperty stores each value directly without running business rules, which is
                ' how a read-only object gets its data.
                LoadProperty(_BarcodeProperty, .GetString("Barcode"))
                LoadProperty(_ProductCodeProperty, .GetString("ProductCode"))
                LoadProperty(_ProductDescriptionProperty, .GetString("ProductDescription"))
                ' The description columns are loaded next to their code columns, so each code and
                ' its text come from the same reader row.
                LoadProperty(_UnitOfMeasureProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                LoadProperty(_LocationProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))

            End With

        End Sub


#End Region


    End Class

End Namespace
