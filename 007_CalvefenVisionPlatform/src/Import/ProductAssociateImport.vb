' Represents one import row that links a product to an associate product, with a priority and
' notes, as a CSLA business object. GetAssociate fetches the row through the data portal by the
' product pair. If no stored row matches, DataPortal_Create initialises a new object from the
' criteria, and its rules are checked straight away. The product pair cannot be written once
' loaded. A grid rule asks the parent list whether the same pair occurs twice.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Control
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace Import
<Serializable()>
Public Class ProductAssociateImport
    Inherits ImportBusinessBase(Of ProductAssociateImport)

#Region " Business Methods "

#Region " Properties "

    ''' <summary>
    ''' Gets the id value
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    ''' <summary>
    ''' Registering with a lambda lets CSLA take the property name from the member rather than from
    ''' a string.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)


    ''' <summary>
    ''' Gets a value indicating whether the user is permitted to create a new <see cref="ProductAssociate"/>.
    ''' </summary>
    Private ReadOnly Property AllowNew As Boolean
        Get
            Return GetProperty(_AllowNewProperty)
        End Get
    End Property
    ''' <summary>
    ''' AllowNew has no setter and is loaded only from the fetch criteria.
    ''' </summary>
    Private Shared ReadOnly _AllowNewProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowNew)


    ''' <summary>
    ''' The product is required both when updating and when creating. The import column "ProductId"
    ''' maps to it and is edited with the named product lookup control.
    ''' </summary>
    <Required()>
    <RequiredForUpdate>
    <RequiredForNew>
    <ImportProperty("ProductId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProductLookUpEdit")>
    Public Property ProductCode As Integer
        Get
            Return GetProperty(_ProductProperty)
        End Get
        Set(value As Integer)
            SetProperty(_ProductProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductCode)

    <Required()>
    <RequiredForUpdate>
    <RequiredForNew>
    <ImportProperty("AssociateProductId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProductLookUpEdit")>
    Public Property AssociateProduct As Integer
        Get
            Return GetProperty(_AssociateProductProperty)
        End Get
        Set(value As Integer)
            SetProperty(_AssociateProductProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _AssociateProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AssociateProduct)

    ''' <summary>
    ''' Priority is required only for new rows and must be at least 1, so an imported 0 or a
    ''' negative value fails the Range check.
    ''' </summary>
    <Required()>
    <RequiredForNew>
    <Range(1, Integer.MaxValue)>
    <ImportProperty("Priority")>
    Public Property Priority As Integer
        Get
            Return GetProperty(_PriorityProperty)
        End Get
        Set(value As Integer)
            SetProperty(_PriorityProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)

    <ImportProperty("Notes")>
    Public Property Notes As String
        Get
            Return GetProperty(_NotesProperty)
        End Get
        Set(value As String)
            SetProperty(_NotesProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
#End Region

    ''' <summary>
    ''' Determines whether a named property may be written to at the current time.
    ''' </summary>
    ''' <param name="propertyName">The name of the property to interrogate.</param>
    ''' <returns>True if the Property can be written.</returns>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        ' The product and associate product identify the record and are set only by loading, so
        ' they are never editable. Every other property falls back to the base rules.
        If propertyName.Equals(_ProductProperty.Name) OrElse propertyName.Equals(_AssociateProductProperty.Name) Then
            Return False
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If
    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' The duplicate check is attached to the associate product with priority 5. The dependency
        ' makes a change to ProductCode re-run the associate product's rules as well.
        ValidationRules.AddRule(Of ProductAssociateImport)(AddressOf CheckProductAssociateOnGrid, _AssociateProductProperty, 5)
        ValidationRules.AddDependentProperty(_ProductProperty, _AssociateProductProperty)
    End Sub

    Private Shared Function CheckProductAssociateOnGrid(
        target As ProductAssociateImport,
        e As Csla.Validation.RuleArgs) As Boolean

        ' The rule passes when either id is 0 or less, or when the parent is not a
        ' ProductAssociateImportList. For example, ProductCode 0 returns True without consulting
        ' the list.
        If target.ProductCode > 0 AndAlso target.AssociateProduct > 0 Then
            Dim parent = TryCast(target.Parent, ProductAssociateImportList)
            If parent IsNot Nothing Then
                ' The description is set before the result is returned, so it is in place whenever
                ' IsDuplicate reports a clash.
                e.Description = "Found duplicate product and associate product combination."
                Return Not parent.IsDuplicate(target.ProductCode,
                  target.AssociateProduct)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Factory method. Retrieves the existing <see cref="ProductAssociate" />.
    ''' </summary>
    Public Shared Function GetAssociate(ProductId As Integer, ProductAssociateId As Integer, AllowNew As Boolean) As ProductAssociateImport
        ' The fetch always yields an object: either the stored row or a newly created one for the
        ' same pair.
        Return DataPortal.Fetch(Of ProductAssociateImport)(New ProductAssociateImportcriteria(ProductId, ProductAssociateId, AllowNew))
    End Function

    ''' <summary>
    ''' Loads a <see cref="ProductAssociate" /> object from the database based on the given criteria. 
    ''' New objects are initialised from the server side DataPortal_Create method.
    ''' </summary>
    ''' <param name="criteria">The <see cref="ProductAssociateImportcriteria"/> object containing the selection criteria.</param>
    Private Sub DataPortal_Fetch(criteria As ProductAssociateImportcriteria)
        ' AllowNew is loaded before the query, so both the existing-row path and the new-row path
        ' carry it.
        LoadProperty(_AllowNewProperty, criteria.AllowNew)

        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' The fields are read by column name below. Only the first matching row is read,
                ' so the pair is expected to match at most one row.
                cmd.CommandText = "SELECT * FROM [ic].[ProductAssociateImport] 
                              WHERE ProductId = @ProductId 
                                AND AssociateProductId = @AssociateProductId"

                ' Both ids are passed as parameters rather than joined into the SQL text.
                cmd.Parameters.AddWithValue("@ProductId", criteria.Product)
                cmd.Parameters.AddWithValue("@AssociateProductId", criteria.ProductAssociate)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' When no row matches, the object is initialised as new from the criteria.
                    ' Checking its rules straight away flags missing required values such as
                    ' Priority.
                    If Not dr.Read Then
                        DataPortal_Create(criteria)
                        CheckRules()
                    Else
                        With dr
                            LoadProperty(_IdProperty, dr.GetInteger("ProductAssociateId"))
                            LoadProperty(_ProductProperty, dr.GetInteger("ProductId"))
                            LoadProperty(_AssociateProductProperty, dr.GetInteger("AssociateProductId"))
                            LoadProperty(_PriorityProperty, dr.GetInteger("Priority"))
                            LoadProperty(_NotesProperty, dr.GetString("Notes"))
                        End With
                    End If
                End Using
            End Using
        End Using
    End Sub

    Private Sub DataPortal_Create(criteria As ProductAssociateImportcriteria)
        ' A new object takes its id from GetNextId rather than from the database row.
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_ProductProperty, criteria.Product)
        LoadProperty(_AssociateProductProperty, criteria.ProductAssociate)

        ' The properties are loaded before the base create, and MarkNew comes last so the object
        ' is treated as an insert.
        MyBase.DataPortal_Create()

        MarkNew()
    End Sub

#End Region

    ''' <summary>
    ''' The criteria must be serializable because it travels through the data portal to
    ''' DataPortal_Fetch.
    ''' </summary>
    <Serializable()>
    Private Class ProductAssociateImportcriteria

        Public ReadOnly Property Product As Integer
            Get
                Return _Product
            End Get
        End Property
        Private _Product As Integer

        Public ReadOnly Property ProductAssociate As Integer
            Get
                Return _ProductAssociate
            End Get
        End Property
        Private _ProductAssociate As Integer

        Public ReadOnly Property AllowNew As Boolean
            Get
                Return Me._AllowNew
            End Get
        End Property
        Private _AllowNew As Boolean

        ''' <summary>
        ''' The three values are captured once and exposed only through read-only properties.
        ''' </summary>
        Public Sub New(Product As Integer, ProductAssociate As Integer, AllowNew As Boolean)
            Me._Product = Product
            Me._ProductAssociate = ProductAssociate
            Me._AllowNew = AllowNew
        End Sub

    End Class

End Class
End Namespace
