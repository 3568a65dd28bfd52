' Represents one imported product–customer row as a CSLA object that lives inside a
' ProductCustomerImportList: product, customer, the customer's own code for the product, unit of
' measure and notes. The two factory methods send different criteria through the data portal. Each
' fetch reads a stored row through the shared Fetch helper or, when none is found, falls back to
' DataPortal_Create, which gives the row a fresh Id and marks it new. Validation compares each row
' with its siblings in the parent list to flag repeated product/customer/unit combinations, and
' queries the database to check that the unit is sellable for the product. Property changes re-run
' that sibling check on the affected rows, so the flags stay current as the grid is edited.
Imports Csla
Imports Csla.Data
Imports Csla.Rules.CommonRules
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.ImportExport
Imports Calvefen.Vision.Platform.Core.SystemConfiguration
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Import

    Public Class ProductCustomerImport
        Inherits ImportBusinessBase(Of ProductCustomerImport)


#Region "Properties"

#Region "Constants"

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Criteria for the fetch by product, customer and unit. It is Serializable so it can pass
        ''' through the CSLA data portal, and AllowNew is carried only so it can be loaded onto the
        ''' fetched object.
        ''' </summary>
        <Serializable()> Private Class ProductCustomerImportCriteria
            Public ReadOnly Property Product() As Integer
                Get
                    Return _Product
                End Get
            End Property
            Private _Product As Integer

            Public ReadOnly Property Customer() As Integer
                Get
                    Return _Customer
                End Get
            End Property
            Private _Customer As Integer

            Public ReadOnly Property UnitOfMeasure() As Integer
                Get
                    Return _UnitOfMeasure
                End Get
            End Property
            Private _UnitOfMeasure As Integer


            Public ReadOnly Property AllowNew() As Boolean
                Get
                    Return _AllowNew
                End Get
            End Property
            Private _AllowNew As Boolean


            Public Sub New(Product As Integer, Customer As Integer, UnitOfMeasure As Integer, AllowNew As Boolean)
                _Product = Product
                _Customer = Customer
                _UnitOfMeasure = UnitOfMeasure
                _AllowNew = AllowNew
            End Sub
        End Class

#End Region

#Region "Business Properties and Methods"

        ' Define property ID
        Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Integer key read from ProductCustomerId. New rows get it from GetNextId, and the
        ''' duplicate check uses it to tell one row from another.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


        Private Shared ReadOnly _ProductCustomerCodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Text form of the key: Fetch sets it to Id.ToString(), and DataPortal_Create sets it to
        ''' "0".
        ''' </summary>
        <RequiredForNew(),
         RequiredForUpdate(),
         ImportProperty("@ProductCustomerId")>
        Public Property Code() As String
            Get
                Return GetProperty(_ProductCustomerCodeProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductCustomerCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowNewProperty As PropertyInfo(Of Boolean) = _
RegisterProperty(Of Boolean)(Function(c) c.AllowNew)
        ''' <summary>
        ''' Loaded only by the fetch by product, customer and unit; the fetch by code leaves it at
        ''' its default of False.
        ''' </summary>
        Private ReadOnly Property AllowNew() As Boolean
            Get
                Return GetProperty(_AllowNewProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.ProductCode)
        <Validation.Required(), RequiredForUpdate(), RequiredForNew(),
         ImportProperty("ProductId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProductLookUpEdit")>
        Public Property ProductCode() As Integer
            Get
                Return GetProperty(_ProductCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProductCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomerCodeProperty As PropertyInfo(Of Integer) = _
           RegisterProperty(Of Integer)(Function(c) c.CustomerCode)
        <Validation.Required(), RequiredForUpdate(), RequiredForNew(),
         ImportProperty("CustomerId", "Calvefen.Vision.WinUI.Controls.RepositoryItemCustomerLookUpEdit")>
        Public Property CustomerCode() As Integer
            Get
                Return GetProperty(_CustomerCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_CustomerCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomerProductCodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.CustomerProductCode)
        ''' <summary>
        ''' The customer's own code for the product, read from the Code column and limited to 30
        ''' characters.
        ''' </summary>
        <Validation.Required(), RequiredForUpdate(), RequiredForNew(),
         Validation.StringLength(30), ImportProperty("Code")>
        Public Property CustomerProductCode() As String
            Get
                Return GetProperty(_CustomerProductCodeProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomerProductCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasureCode)
        ''' <summary>
        ''' Zero means no unit was chosen. IsValidUOM passes such rows without querying, while the
        ''' duplicate check still compares zero like any other unit.
        ''' </summary>
        <ImportProperty("UnitOfMeasureId", "Calvefen.Vision.WinUI.Controls.RepositoryItemUnitOfMeasureLookUpEdit", , ImportPropertyAttribute.PropertyParentType.Secondary)>
        Public Property UnitOfMeasureCode() As Integer
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_UnitOfMeasureCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Notes)
        <ImportProperty("Notes")>
        Public Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

#Region "Methods"

        ''' <summary>
        ''' Override of the base CanWriteProperty.
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Whether a row is a duplicate depends on the other rows, so a change to a key field
        ''' re-runs the customer-code rules on every sibling that could be affected. The sibling
        ''' list includes this row itself.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(propertyName As String)
            Dim list As ProductCustomerImportList = TryCast(Parent, ProductCustomerImportList)
            ' Filtering on the unchanged product catches rows that clashed with the old customer
            ' as well as those that clash with the new one. Example: rows A and B both at product
            ' 1, customer 1, unit 1 are both flagged; changing A to customer 2 re-checks B, which
            ' then clears.
            If (list IsNot Nothing AndAlso propertyName.Equals(_CustomerCodeProperty.Name)) Then
                list.Where(Function(obj) obj.ProductCode = ProductCode).ToList.ForEach(Sub(s)
                                                                                           s.CheckRules(_CustomerCodeProperty)
                                                                                       End Sub)

            End If

            ' Mirror case: when the product changes, every row with the same customer is
            ' re-checked.
            If (list IsNot Nothing AndAlso propertyName.Equals(_ProductCodeProperty.Name)) Then
                list.Where(Function(obj) obj.CustomerCode = CustomerCode).ToList.ForEach(Sub(s)
                                                                                             s.CheckRules(_CustomerCodeProperty)
                                                                                         End Sub)

            End If
            ' Rows with the same product and customer may have matched this row's old unit or may
            ' match the new one.
            If (list IsNot Nothing AndAlso propertyName.Equals(_UnitOfMeasureCodeProperty.Name)) Then
                list.Where(Function(obj) obj.ProductCode = ProductCode AndAlso obj.CustomerCode = CustomerCode).ToList.ForEach(Sub(s)
                                                                                                                                     s.CheckRules(_CustomerCodeProperty)
                                                                                                                                 End Sub)

            End If
            ' The base raises the change notification only after the siblings have been
            ' re-checked.
            MyBase.OnPropertyChanged(propertyName)
        End Sub

        ''' <summary>
        ''' Add object authorization rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The duplicate rule is attached to the customer code, so its message shows on that
            ' column. The dependent-property registrations that follow tie the product, customer
            ' product code and unit to the customer code's rules.
            ValidationRules.AddRule(Of ProductCustomerImport)(AddressOf CheckProductCustomerOnGrid, _CustomerCodeProperty, 5)
            ValidationRules.AddDependentProperty(_ProductCodeProperty, _CustomerCodeProperty, True)
            ValidationRules.AddDependentProperty(_CustomerProductCodeProperty, _CustomerCodeProperty, True)
            ValidationRules.AddDependentProperty(_UnitOfMeasureCodeProperty, _CustomerCodeProperty, True)
            ' There are two unit rules: ValidUnitOfMeasure at priority 1, then the database
            ' sellability check at priority 2.
            ValidationRules.AddRule(AddressOf ValidUnitOfMeasure, _UnitOfMeasureCodeProperty, 1)
            ValidationRules.AddRule(Of ProductCustomerImport)(AddressOf IsValidUOM, _UnitOfMeasureCodeProperty, 2)
        End Sub

        ''' <summary>
        ''' Returns False when another row in the same parent list has the same product, customer
        ''' and unit but a different Id. A row with no parent, or with its product or customer not
        ''' yet above zero, always passes.
        ''' </summary>
        Public Shared Function CheckProductCustomerOnGrid(target As ProductCustomerImport, e As RuleArgs) As Boolean
            If target.Parent IsNot Nothing AndAlso target.ProductCode > 0 AndAlso target.CustomerCode > 0 Then
                e.Description = "Found duplicate Product/Customer/UOM combination."
                ' The parent is assumed to be a ProductCustomerImportList; DirectCast throws for
                ' any other parent type.
                Dim productCustomerList As ProductCustomerImportList = DirectCast(target.Parent, ProductCustomerImportList)
                ' Example: rows with Id 4 and Id 9, both at product 12, customer 30 and unit 0,
                ' fail against each other. The Id comparison keeps a row from matching itself.
                If productCustomerList.Any(Function(obj) obj.ProductCode = target.ProductCode AndAlso
                                                                         obj.CustomerCode = target.CustomerCode AndAlso
                                                                         obj.UnitOfMeasureCode = target.UnitOfMeasureCode AndAlso
                                                                         obj.Id <> target.Id) Then
                    Return False
                End If
            End If
            Return True
        End Function

        Private Shared Function IsValidUOM(target As ProductCustomerImport, e As RuleArgs) As Boolean
            ' No unit was chosen, so there is nothing to check against the product.
            If target.UnitOfMeasureCode = 0 Then
                Return True
            End If

            ' The interpolated parts are fixed strings, so the query text never changes and only
            ' the ids vary, passed as parameters. A row is found only when the unit is linked to
            ' the product and marked sellable.
            Dim cmd = $"SELECT {"CanSell"} 
                                                                       FROM {"[ic].[ProductUnitOfMeasure]"} 
                                                                      WHERE {"ProductId"} = @ProductId 
                                                                        AND {"UnitOfMeasureId"} = @UnitOfMeasureId
                                                                        AND {"CanSell"} = @TrueValue"
            Dim isAssigned As Boolean = ScalarCommand.Execute(Of Boolean)(cmd, New Dictionary(Of String, Object) From {
                {"@ProductId", target.ProductCode},
                {"@UnitOfMeasureId", target.UnitOfMeasureCode},
                {"@TrueValue", True}
            })
            ' The description is set every time but is shown only when the rule returns False.
            e.Description = "Unit of Measure must be assigned to the product"
            Return isAssigned
        End Function

#End Region

#End Region

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' DataPortal.Fetch routes to the DataPortal_Fetch overload whose parameter matches the
        ''' criteria type, here the one for product, customer and unit.
        ''' </summary>
        Public Shared Function GetProductCustomer(ProductId As Integer, CustomerId As Integer, UnitOfMeasureId As Integer, AllowNew As Boolean) As ProductCustomerImport
            Return DataPortal.Fetch(Of ProductCustomerImport)(New ProductCustomerImportCriteria(ProductId, CustomerId, UnitOfMeasureId, AllowNew))
        End Function

        ''' <summary>
        ''' Routes to the SingleCriteria overload, which matches the code against ProductCustomerId.
        ''' </summary>
        Public Shared Function GetProductCustomer(Code As String) As ProductCustomerImport
            Return DataPortal.Fetch(Of ProductCustomerImport)(New Csla.SingleCriteria(Of ProductCustomerImport, String)(Code))
        End Function
#End Region

#Region "Data Access"

        ''' <summary>
        ''' Loads a ProductCustomerImport object from the database, based on given criteria.
        ''' </summary>
        ''' <param name="criteria">The product customer code.</param>
        Private Sub DataPortal_Fetch(criteria As Csla.SingleCriteria(Of ProductCustomerImport, String))
            ' Prepare parameters for loading ProductCustomer
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = $"SELECT * FROM {"[ic].[ProductCustomerImport]"} 
                                      WHERE {"ProductCustomerId"} = @ProductCustomerId"

                    ' Add filter parameters
                    cmd.Parameters.AddWithValue("@ProductCustomerId", criteria.Value)

                    ' A missing row raises no error. A new object is created instead, with no
                    ' product, customer or unit loaded and with AllowNew left False.
                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then
                            Fetch(dr)
                        Else
                            Me.DataPortal_Create()
                        End If
                    End Using
                End Using
            End Using


        End Sub

        ''' <summary>
        ''' Loads the stored import row for the product, customer and unit of measure. When none
        ''' exists, a new row is built for those ids instead, so callers always get an object back.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As ProductCustomerImportCriteria)
            ' AllowNew is loaded before the query, so it is set whether a stored row is found or a
            ' new one is created.
            LoadProperty(_AllowNewProperty, criteria.AllowNew)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' All three ids must match exactly, so a unit of 0 finds only rows stored with
                    ' unit 0.
                    cmd.CommandText = "SELECT * FROM [ic].[ProductCustomerImport] 
                                      WHERE ProductId = @ProductId 
                                        AND CustomerId = @CustomerId 
                                        AND UnitOfMeasureId = @UnitOfMeasureId"
                    cmd.Parameters.AddWithValue("@ProductId", criteria.Product)
                    cmd.Parameters.AddWithValue("@CustomerId", criteria.Customer)
                    cmd.Parameters.AddWithValue("@UnitOfMeasureId", criteria.UnitOfMeasure)

                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then
                            Fetch(dr)
                        Else
                            ' The ids are loaded before the create, so the rules that the base
                            ' create checks already see them.
                            LoadProperty(_ProductCodeProperty, criteria.Product)
                            LoadProperty(_CustomerCodeProperty, criteria.Customer)
                            LoadProperty(_UnitOfMeasureCodeProperty, criteria.UnitOfMeasure)
                            Me.DataPortal_Create()
                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Loads the reader's current row; both fetches read the same columns.
        ''' </summary>
        Private Sub Fetch(dr As ExtendedSafeDataReader)
            With dr
                ' Fill primary details
                LoadProperty(_IdProperty, .GetInteger("ProductCustomerId"))
                ' Code mirrors the database key, so a loaded row's Code is the text of its
                ' ProductCustomerId.
                LoadProperty(_ProductCustomerCodeProperty, Me.Id.ToString())
                LoadProperty(_ProductCodeProperty, dr.GetInteger("ProductId"))
                LoadProperty(_CustomerCodeProperty, .GetInteger("CustomerId"))
                LoadProperty(_CustomerProductCodeProperty, .GetString("Code"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
            End With
        End Sub

        ''' <summary>
        ''' Shared fallback for both fetches when no stored row exists. The Id and Code are set
        ''' before the base create runs, and MarkNew comes after it, so the object leaves flagged as
        ''' new.
        ''' </summary>
        Private Sub DataPortal_Create()
            ' Handle new ProductCustomer
            LoadProperty(_IdProperty, GetNextId())
            ' "0" is the Code of any row not yet stored, unlike the Id-based text that Fetch gives
            ' stored rows.
            LoadProperty(_ProductCustomerCodeProperty, "0")
            MyBase.DataPortal_Create()
            MarkNew()
        End Sub

#End Region


    End Class


End Namespace
