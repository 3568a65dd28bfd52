' Holds one product alternate export row as read-only properties: an identity, the product and
' alternate product codes and descriptions, a priority and notes. The list class calls GetObject
' for each reader row. GetObject goes through the data portal's FetchChild, which invokes
' Child_Fetch to copy the columns into the registered properties with LoadProperty.
Imports System.Reflection
Imports Csla
Imports Csla.Rules.CommonRules
Imports Csla.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Export

    <Serializable()> _
    Public Class ProductAlternateExportInfo : Inherits CalvefenReadOnlyBase(Of ProductAlternateExportInfo)


#Region " Attributes & Properties "

        ''' <summary>
        ''' RegisterProperty names each field after the property in its lambda, so the registered
        ''' names follow the properties and not the reader columns.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the export info identity
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' ReadProperty returns the stored value without the per-property read
                ' authorization check that GetProperty applies.
                Return ReadProperty(_IdProperty)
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

        ''' <summary>
        ''' Registered under the name AlternateProduct, although its value is filled from the
        ''' AlternateProductCode column.
        ''' </summary>
        Private Shared ReadOnly _AlternateProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AlternateProduct)
        Public ReadOnly Property AlternateProduct() As String
            Get
                Return ReadProperty(_AlternateProductCodeProperty)
            End Get

        End Property



        Private Shared ReadOnly _AlternateProductDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AlternateProductDescription)
        Public ReadOnly Property AlternateProductDescription() As String
            Get
                Return ReadProperty(_AlternateProductDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)
        Public ReadOnly Property Priority() As Integer
            Get
                ' Unlike the code and description properties, Priority and Notes use GetProperty.
                ' A caller without read permission on them gets the type's default instead of the
                ' stored value.
                Return GetProperty(_PriorityProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property


#End Region

#Region " Object Factory "

        ''' <summary>
        ''' Public so that FetchChild can create the instance before it calls Child_Fetch.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region " Data Access "

        Friend Overloads Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductAlternateExportInfo
            ' FetchChild creates the object as a child and passes the reader on to Child_Fetch.
            ' The caller's Read loop must already have positioned the reader on a row.
            Return Csla.DataPortal.FetchChild(Of ProductAlternateExportInfo)(dr)
        End Function

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            'NOTE: need to register the property in asceding order so that 
            '      the LoadProperty(Of Type)(PropertyDefinition,value) overload
            '      is able to return the null value for the types 
            '      since there is no default INDEX (0,1,2...etc) for Information properties
            LoadProperty(_IdProperty, edr.GetInteger("ProductAlternateId"))
            ' Columns are read by name, so their position in the SELECT * result does not matter.
            LoadProperty(_ProductCodeProperty, edr.GetString("ProductCode"))
            LoadProperty(_ProductDescriptionProperty, edr.GetString("ProductDescription"))
            LoadProperty(_AlternateProductCodeProperty, edr.GetString("AlternateProductCode"))
            LoadProperty(_AlternateProductDescriptionProperty, edr.GetString("AlternateProductDescription"))
            LoadProperty(_PriorityProperty, edr.GetInteger("Priority"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))


        End Sub


#End Region


    End Class

End Namespace
