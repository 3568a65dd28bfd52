' Models one customer-specific product code for a product, keyed by customer and unit of measure,
' as an editable child of ProductCustomerList, whose own parent is a Product. Validation rules
' reach up through Parent and RootParent for two checks: they reject a customer/unit pair that
' already exists, either among in-memory siblings or among stored rows, and they require a unit
' the product can sell. Objects come from the data portal's child create and fetch methods. On
' save, Child_Insert and Child_Update both receive the product Id, run one merge stored procedure
' and read the resulting Id back.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Debtors
Imports System.Linq
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory
''' <summary>
''' Represents a Product Customer
''' </summary>
<Serializable()> _
Public Class ProductCustomer
    Inherits CalvefenGeneralBusinessBase(Of ProductCustomer)
    Implements Core.ICloneAsNew

#Region "Business Properties & Methods"

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)( _
        Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Customer)
    <Validation.Required()> _
    Public Property Customer() As Integer
        Get
            Return GetProperty(_CustomerProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_CustomerProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _CustomerProductCodeProperty As PropertyInfo(Of String) = _
       RegisterProperty(Of String)(Function(c) c.CustomerProductCode)
    <Validation.Required()> _
    <Validation.StringLength(30)> _
    Public Property CustomerProductCode() As String
        Get
            Return GetProperty(_CustomerProductCodeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CustomerProductCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
    ''' <summary>
    ''' Zero means no unit is chosen. IsValidUOM accepts it, and the duplicate check treats two
    ''' zero-unit entries for the same customer as a clash.
    ''' </summary>
    Public Property UnitOfMeasure() As Integer
        Get
            Return GetProperty(_UnitOfMeasureProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_UnitOfMeasureProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Notes)
    Public Property Notes() As String
        Get
            Return GetProperty(_NotesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_NotesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Turns a copy into an unsaved object. MarkNew flags it as new, which also reopens Customer
    ''' for writing through CanWriteProperty. A fresh Id from GetNextId replaces the source's Id, so
    ''' the duplicate checks, which exclude entries by Id, no longer skip the source.
    ''' </summary>
    Private Sub CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
        MarkNew()
        LoadProperty(_IdProperty, GetNextId)
    End Sub

    ''' <summary>
    ''' Customer can be changed only before the first save; once IsNew is false, writes to it are
    ''' refused. Every other property falls back to the base rules.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        If propertyName.Equals(_CustomerProperty.Name) Then
            Return IsNew
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If
    End Function

#End Region

#Region "Validation"

    ''' <summary>
    ''' Rules run in ascending priority, so the -5 rule on Customer runs before the duplicate check
    ''' (1) and the existence checks (2).
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ValidationRules.AddRule(AddressOf Validation.CommonRules.IgnoreRulesWhenNotDirty, _CustomerProperty, -5)

        ValidationRules.AddRule(Of ProductCustomer)(AddressOf CheckDuplicates, _CustomerProperty, 1)
        ' Changing UnitOfMeasure reruns Customer's rules, so CheckDuplicates, which is attached
        ' only to Customer, also reacts to a new unit.
        ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _CustomerProperty)
        ValidationRules.AddRule(Of ProductCustomer)(AddressOf Validation.CommonRules.ValidCustomer, _CustomerProperty, 2)
        ValidationRules.AddRule(Of ProductCustomer)(AddressOf Validation.CommonRules.ValidUnitOfMeasure, _UnitOfMeasureProperty, 2)
        ' The unit is checked twice: first by ValidUnitOfMeasure, then by IsValidUOM, which also
        ' needs the owning product to offer the unit for sale.
        ValidationRules.AddRule(Of ProductCustomer)(AddressOf IsValidUOM, _UnitOfMeasureProperty, 2)

    End Sub

    ''' <summary>
    ''' Fails when another entry has the same Customer and UnitOfMeasure. It looks first at the
    ''' sibling list in memory and then at stored rows for the owning product. Both steps skip the
    ''' entry's own Id, so an object never clashes with itself. Without a parent list the rule
    ''' passes.
    ''' </summary>
    Private Shared Function CheckDuplicates(target As ProductCustomer, e As Csla.Validation.RuleArgs) As Boolean
        If target.Parent Is Nothing Then Return True

        With CType(target.Parent, ProductCustomerList)
            Dim oParams As Generic.Dictionary(Of String, Object)

            ' Example: a sibling with Id 4, customer 12 and unit 3 clashes with this object (Id 9,
            ' customer 12, unit 3), so the rule fails. With unit 5 there is no clash and the check
            ' moves on to the database query.
            If .Any(Function(pl) pl.Customer = target.Customer AndAlso _
                                  pl.UnitOfMeasure = target.UnitOfMeasure AndAlso _
                                  pl.Id <> target.Id) Then
                e.Description = "Duplicate Customer/UOM combinations are not allowed"
                Return False
            End If

            ' Without a Product above the list there is no product Id to query, so only the
            ' in-memory check applies.
            If .RootParent Is Nothing Then Return True

            oParams = New Generic.Dictionary(Of String, Object)
            oParams.Add("@ProductCustomerId", target.Id)
            oParams.Add("@ProductId", CType(target.Parent, ProductCustomerList).RootParent.Id)
            oParams.Add("@CustomerId", target.Customer)
            oParams.Add("@UnitOfMeasureId", target.UnitOfMeasure)

            ' Table and column names are fixed literals formatted into the text, while all values
            ' go in as parameters. Any row for the same product, customer and unit under another
            ' ProductCustomerId counts as a duplicate.
            If Core.Data.ScalarCommand.RecordExists( _
                String.Format("SELECT NULL  " & vbCrLf & _
                              "                                        FROM {0} PC  " & vbCrLf & _
                              "                                       WHERE {1} = @ProductId  " & vbCrLf & _
                              "                                         AND {2} = @CustomerId  " & vbCrLf & _
                              "                                         AND {3} = @UnitOfMeasureId  " & vbCrLf & _
                              "                                         AND {4} <> @ProductCustomerId", "[ic].[ProductCustomer]", "ProductId", "CustomerId", "UnitOfMeasureId", "ProductCustomerId"), _
                              oParams) Then

                e.Description = "Duplicate Customer/UOM combinations are not allowed"
                Return False
            End If

            Return True

        End With
    End Function

    Private Shared Function CheckProductActive(target As ProductCustomer, e As Csla.Validation.RuleArgs) As Boolean
        Dim oParams As Generic.Dictionary(Of String, Object)

        oParams = New Generic.Dictionary(Of String, Object)
        oParams.Add("@IsActive", 1)
        oParams.Add("@ProductId", CType(target.Parent, ProductCustomerList).RootParent.Id)
        If Not Core.Data.ScalarCommand.RecordExists( _
            String.Format("SELECT NULL " & vbCrLf & _
                          "                                            FROM {0} PA " & vbCrLf & _
                          "                                           WHERE {1} = @IsActive " & vbCrLf & _
                          "                                             AND {2} = @ProductId", "[ic].[Product]", "IsActive", "ProductId"), _
                          oParams) Then

            e.Severity = Csla.Validation.RuleSeverity.Warning
            e.Description = "Product Is Not active"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Passes when no unit is set (0), or when there is no parent list or product to check against.
    ''' Otherwise the product must hold a unit entry with this UnitOfMeasureId and CanSell set.
    ''' </summary>
    Private Shared Function IsValidUOM(target As ProductCustomer, e As Csla.Validation.RuleArgs) As Boolean
        If target.UnitOfMeasure = Nothing Then Return True

        Dim productCustomerList As ProductCustomerList = TryCast(target.Parent, ProductCustomerList)

        If productCustomerList IsNot Nothing Then

            If productCustomerList.RootParent IsNot Nothing Then
                ' Set before the test; the description only matters when the Any call below
                ' returns False.
                e.Description = "Unit of Measure must be assigned to the product"

                Return productCustomerList.RootParent.ProductUnitsOfMeasure _
                    .Any(Function(o) o.UnitOfMeasureId = target.UnitOfMeasure AndAlso o.CanSell)
            End If

        End If

        Return True

    End Function

#End Region

#Region "Constructor"

    Private Sub New()
        DisableIEditableObject = True ' Avoid logic for edit
    End Sub

#End Region

#Region "Data Provision"

    ''' <summary>
    ''' Builds an object from the reader's current row through the data portal, which calls
    ''' Child_Fetch, so the reader must already be positioned on a row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductCustomer
        Return DataPortal.FetchChild(Of ProductCustomer)(dr)
    End Function

    Friend Shared Function GetObject() As ProductCustomer
        Return DataPortal.CreateChild(Of ProductCustomer)()
    End Function

    ''' <summary>
    ''' A new object takes its Id from GetNextId. That value is what the merge procedure receives
    ''' until the procedure returns the stored Id.
    ''' </summary>
    Protected Overrides Sub Child_Create()
        LoadProperty(_IdProperty, GetNextId)

        MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Maps the reader's columns onto properties; the stored column Code becomes
    ''' CustomerProductCode. LoadProperty sets the values without running rules or marking the
    ''' object dirty.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            LoadProperty(_IdProperty, .GetInteger("ProductCustomerId"))
            LoadProperty(_CustomerProperty, .GetInteger("CustomerId"))
            LoadProperty(_CustomerProductCodeProperty, .GetString("Code"))
            LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
            LoadProperty(_NotesProperty, .GetString("Notes"))
        End With
    End Sub

    Private Sub Child_Insert(parentId As Integer)
        DoInsertUpdate(parentId)
    End Sub

    Private Sub Child_Update(parentId As Integer)
        DoInsertUpdate(parentId)
    End Sub

    ''' <summary>
    ''' Removes the stored row by this object's Id through a stored procedure on the platform
    ''' company connection.
    ''' </summary>
    Private Sub Child_DeleteSelf(ParentId As Integer)
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            With cm.Connection.CreateCommand

                .CommandType = CommandType.StoredProcedure
                .CommandText = "[ic].[deleteProductCustomer]"

                .Parameters.AddWithValue("@ProductCustomerId", ReadProperty(_IdProperty))

                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Shared by Child_Insert and Child_Update. One merge stored procedure receives the current Id
    ''' and all values, while ParentId supplies the owning product.
    ''' </summary>
    Private Sub DoInsertUpdate(ParentId As Integer)

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            With cm.Connection.CreateCommand

                .CommandType = CommandType.StoredProcedure
                .CommandText = "[ic].[mergeProductCustomer]"

                Dim parameter As New SqlClient.SqlParameter("@ProductCustomerId", SqlDbType.Int)
                ' InputOutput lets the procedure take the current Id in and hand back the Id of
                ' the row it wrote.
                parameter.Direction = ParameterDirection.InputOutput
                parameter.Value = Id

                ' Property reads inside this block skip authorization checks, so the values can
                ' always be sent.
                Using BypassPropertyChecks

                    .Parameters.Add(parameter)

                    .Parameters.AddWithValue("@ProductId", ParentId)
                    .Parameters.AddWithValue("@CustomerId", Customer)
                    .Parameters.AddWithValue("@Code", CustomerProductCode)
                    .Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                    .Parameters.AddWithValue("@Notes", Notes)

                    .ExecuteNonQuery()


                    ' Adopts the Id returned by the procedure, so later saves and the duplicate
                    ' checks use the stored row's Id.
                    LoadProperty(_IdProperty, Convert.ToInt32(parameter.Value))

                End Using
            End With
        End Using

    End Sub

#End Region

End Class
End Namespace
