' Models a product's alternate products as editable CSLA child objects in a child list, with
' validation rules and SQL persistence. A ProductAlternateList whose parent is a Product loads its
' rows by that product's id. When saving, it passes the product's Id down to each child, and each
' ProductAlternate writes itself through a merge stored procedure and reads its id back. Rules on
' Product reject an alternate equal to the owning product, or one repeated in the list or in the
' database. Rules on Priority renumber siblings so that priorities stay distinct. Rules that
' consult the list only act once the item has been added to it.
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

    ''' <summary>
    ''' One alternate of a product: the alternate's product id, a priority that orders it among its
    ''' siblings, and free-text notes.
    ''' </summary>
    <Serializable()>
    Public Class ProductAlternate
        Inherits Core.CalvefenGeneralBusinessBase(Of ProductAlternate)
        Implements Core.ICloneAsNew

#Region "Properties"

        ''' <summary>
        ''' Registered property metadata. Values go through GetProperty/SetProperty so that rules
        ''' and dirty tracking run, or through LoadProperty when those must be skipped.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)
        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Product)
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)


        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The setter goes through SetProperty, so changing the value re-runs the Priority rules
        ''' registered in AddBusinessRules.
        ''' </summary>
        <PositiveRange()>
        Public Property Priority As Integer
            Get
                Return GetProperty(_PriorityProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PriorityProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Forwards to Product, so reads and writes get Product's validation and its new-only write
        ''' restriction.
        ''' </summary>
        <Obsolete("Use Product property instead")>
        Public Property AlternateId As Integer
            Get
                Return Me.Product
            End Get
            Set(value As Integer)
                Me.Product = value
            End Set
        End Property

        <Required()>
        Public Property Product As Integer
            Get
                Return GetProperty(_ProductProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProductProperty, value)
            End Set
        End Property

        Public Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

#End Region


        ''' <summary>
        ''' Turns a copy into an unsaved object with a fresh id from GetNextId, so the next save
        ''' goes through Child_Insert and adds a new row instead of updating the source row.
        ''' </summary>
        Private Sub Implements_ICloneAsNew_CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
            MarkNew()
            LoadProperty(_IdProperty, GetNextId())
        End Sub

        ''' <summary>
        ''' Product may only change while the object is new; after a fetch or save, the alternate
        ''' product is fixed and only Priority and Notes stay editable.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_ProductProperty.Name) Then
                Return IsNew
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' Rules on one property run in ascending priority order, so the -5 rule comes first and
        ''' RenumberPriority (1) shifts siblings before UniquePriority (2) looks for clashes.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf CommonRules.IgnoreRulesWhenNotDirty, _ProductProperty, -5)
            ValidationRules.AddRule(Of ProductAlternate)(AddressOf CheckSameAsParent, _ProductProperty)
            ValidationRules.AddRule(Of ProductAlternate)(AddressOf CheckDuplicates, _ProductProperty, 1)
            ValidationRules.AddRule(Of ProductAlternate)(AddressOf CommonRules.ValidProduct, _ProductProperty, 2)

            ValidationRules.AddRule(Of ProductAlternate)(AddressOf UniquePriority, _PriorityProperty, 2)
            ValidationRules.AddRule(Of ProductAlternate)(AddressOf RenumberPriority, _PriorityProperty, 1)
        End Sub

        ''' <summary>
        ''' With no parent, or a parent that is not a ProductAlternateList or has no Product root,
        ''' there is nothing to compare against and the rule passes.
        ''' </summary>
        Private Shared Function CheckSameAsParent(target As ProductAlternate, e As Csla.Validation.RuleArgs) As Boolean
            If target.Parent Is Nothing Then Return True

            Dim ParentList = TryCast(target.Parent, ProductAlternateList)
            If ParentList IsNot Nothing AndAlso ParentList.RootParent IsNot Nothing AndAlso ParentList.RootParent.Id = target.Product Then
                e.Description = "Alternate product cannot be the same as the base product"
                e.Severity = Csla.Validation.RuleSeverity.Error
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Checks the in-memory siblings first and then the database, excluding this object's own
        ''' Id both times. For example, if the list already holds an item with Product 42, setting
        ''' another item to 42 fails here before any query is made.
        ''' </summary>
        Private Shared Function CheckDuplicates(target As ProductAlternate, e As Csla.Validation.RuleArgs) As Boolean
            If target.Parent Is Nothing Then Return True

            Dim parent = DirectCast(target.Parent, ProductAlternateList)
            If parent.Any(Function(pl) pl.Product = target.Product AndAlso pl.Id <> target.Id) Then
                e.Description = "Duplicate alternate product is not allowed"
                Return False
            End If

            ' A list without a Product root cannot be matched against stored rows, so the database
            ' check is skipped.
            If parent.RootParent Is Nothing Then Return True

            'Check database as well..
            Dim parameters As New Dictionary(Of String, Object)
            parameters.Add("@AlternateProductId", target.Product)
            parameters.Add("@ProductId", DirectCast(target.Parent, ProductAlternateList).RootParent.Id)
            parameters.Add("@ProductAlternativeId", target.Id)

            ' Looks for another stored row of the same owning product with this alternate product.
            ' Rows with this object's id are excluded so that saving an existing row does not
            ' count as a duplicate of itself.
            If ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} PA WHERE {1} = @AlternateProductId  AND {2} = @ProductId  AND {3} <> @ProductAlternativeId", "[ic].[ProductAlternate]", "AlternateProductId", "ProductId", "ProductAlternateId"), parameters) Then
                e.Description = "Duplicate alternate product Is Not allowed"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Passes only when the Product table has a row with this id and IsActive = 1. On failure
        ''' it reports a warning rather than an error.
        ''' </summary>
        Private Shared Function CheckProductActive(target As ProductAlternate, e As Csla.Validation.RuleArgs) As Boolean
            Dim parameters As New Dictionary(Of String, Object)

            parameters.Add("@IsActive", 1)
            parameters.Add("@ProductId", target.Product)
            If Not ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} PA WHERE {1} = @IsActive  And {2} = @ProductId", "[ic].[Product]", "IsActive", "ProductId"), parameters) Then
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Product Is Not active"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Always returns True; its job is to keep priorities distinct. A Priority of 0 becomes the
        ''' list maximum plus one: siblings 1, 2, 3 give 4. A lone item gives 1. A clash shifts
        ''' every other item at or above the new value up by one: setting an item to 2 among 1, 2, 3
        ''' makes the old 2 and 3 become 3 and 4.
        ''' </summary>
        Private Shared Function RenumberPriority(target As ProductAlternate, e As Csla.Validation.RuleArgs) As Boolean
            Dim parent As ProductAlternateList = TryCast(target.Parent, ProductAlternateList)
            If parent IsNot Nothing Then
                If target.Priority = 0 Then
                    target.Priority = parent.Max(Function(obj) obj.Priority) + 1
                Else
                    If parent.Where(Function(obj) obj.Priority = target.Priority).Count() > 1 Then
                        For Each item In parent.Where(Function(obj) obj.Id <> target.Id And obj.Priority >= target.Priority)
                            ' The bumped siblings are changed with checks bypassed, so their own
                            ' rules do not fire. MarkDirty(True) flags them so the list saves
                            ' their new priority.
                            Using item.BypassPropertyChecks
                                item.Priority += 1
                                item.MarkDirty(True)
                            End Using
                        Next
                    End If
                End If

            End If

            Return True
        End Function

        ''' <summary>
        ''' Runs after RenumberPriority, so it only fails if a clash survived renumbering, for
        ''' example when the item is not in the list it reports as its parent.
        ''' </summary>
        Private Shared Function UniquePriority(target As ProductAlternate, e As Csla.Validation.RuleArgs) As Boolean
            Dim parent As ProductAlternateList = TryCast(target.Parent, ProductAlternateList)
            If parent IsNot Nothing Then
                'see if we have a duplicated priority now
                Dim duplicate = parent.FirstOrDefault(Function(p) p.Priority.Equals(target.Priority) AndAlso Not p.Id.Equals(target.Id))
                If duplicate IsNot Nothing Then
                    e.Description = "Duplicate priorities are not allowed"
                    Return False
                End If
            End If

            Return True
        End Function

#Region "Constructors"

        Private Sub New()
            ' Set disable IEditableObject to true so that validation rules are continually fired.
            If Me.GetType Is GetType(ProductAlternate) Then DisableIEditableObject = True
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Builds a child from the current row of an open reader; the caller advances the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductAlternate
            Return DataPortal.FetchChild(Of ProductAlternate)(dr)
        End Function

        Friend Shared Function GetObject() As ProductAlternate
            Return DataPortal.CreateChild(Of ProductAlternate)()
        End Function

        ''' <summary>
        ''' Priority starts at 0 so that RenumberPriority assigns the next free number once the item
        ''' is in a list and its rules are checked.
        ''' </summary>
        Protected Overrides Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_PriorityProperty, 0)

            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Column names here must match the ProductAlternate table read by
        ''' ProductAlternateList.Child_Fetch.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("ProductAlternateId"))
                LoadProperty(_ProductProperty, .GetInteger("AlternateProductId"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_PriorityProperty, .GetInteger("Priority"))

                ' Runs the Product rules after loading so that the broken-rule state reflects the
                ' stored values.
                ValidationRules.CheckRules(_ProductProperty)
            End With
        End Sub

        Private Sub Child_Insert(ParentId As Integer)
            DoInsertUpdate(ParentId)
        End Sub

        Private Sub Child_Update(ParentId As Integer)
            DoInsertUpdate(ParentId)
        End Sub

        ''' <summary>
        ''' Deletes by this object's id alone through the delete stored procedure.
        ''' </summary>
        Private Sub Child_DeleteSelf(ByVal ParentId As Integer)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteProductAlternate]"
                    cmd.Parameters.AddWithValue("@ProductAlternateId", Me.ReadProperty(_IdProperty))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update share one merge procedure. The InputOutput parameter sends the current
        ''' Id in and carries the stored row's id back. That id is loaded without rules, so later
        ''' saves and CheckDuplicates' id exclusion use it.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal ParentId As Integer)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[mergeProductAlternate]"

                    Dim par As New SqlClient.SqlParameter("@ProductAlternateId", SqlDbType.Int)
                    par.Direction = ParameterDirection.InputOutput
                    par.Value = Id

                    Using BypassPropertyChecks
                        With cmd
                            .Parameters.Add(par)
                            .Parameters.AddWithValue("@ProductId", ParentId)
                            .Parameters.AddWithValue("@AlternateProductId", Product)
                            .Parameters.AddWithValue("@Notes", Notes)
                            .Parameters.AddWithValue("@Priority", Priority)

                            .ExecuteNonQuery()

                            LoadProperty(_IdProperty, Convert.ToInt32((par.Value)))
                        End With
                    End Using
                End Using
            End Using
        End Sub
#End Region


    End Class
    ''' <summary>
    ''' Child list of ProductAlternate items whose parent is expected to be a Product.
    ''' </summary>
    <Serializable()>
    Public Class ProductAlternateList
        Inherits Core.CalvefenBusinessListBase(Of ProductAlternateList, ProductAlternate)

        ''' <summary>
        ''' Nothing when the list has no parent or its parent is not a Product; the rules then skip
        ''' checks that need the owning product.
        ''' </summary>
        Friend ReadOnly Property RootParent As Product
            Get
                Return TryCast(Parent, Product)
            End Get
        End Property

        ''' <summary>
        ''' The item is added before its rules are checked so that Parent is set and the list-based
        ''' rules can see the siblings; a new item's Priority of 0 becomes the next number.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim obj As ProductAlternate = DataPortal.CreateChild(Of ProductAlternate)()

            Add(obj)
            obj.CheckRules()

            Return obj
        End Function


#Region "Constructors"

        Private Sub New()
            ' Require use of factory methods
        End Sub

        ''' <summary>
        ''' An id below 1 means the owning product has no stored rows yet, so an empty new list is
        ''' created instead of querying.
        ''' </summary>
        Friend Shared Function GetList(ByVal parentId As Integer) As ProductAlternateList
            If parentId < 1 Then
                Return DataPortal.CreateChild(Of ProductAlternateList)()
            Else
                Return DataPortal.FetchChild(Of ProductAlternateList)(parentId)
            End If
        End Function

#End Region


#Region "Data Access"

        Private Shadows Sub Child_Create()
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Loads every alternate row of the given product in reader order; each row becomes a child
        ''' through ProductAlternate.GetObject.
        ''' </summary>
        Private Sub Child_Fetch(ByVal ParentId As Integer)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductID", "[ic].[ProductAlternate]", "ProductId")
                    cmd.Parameters.AddWithValue("@ProductID", ParentId)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Add(ProductAlternate.GetObject(edr))

                        End While
                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Expects the owning Product as the first parameter and passes its Id on, so each child's
        ''' insert, update or delete receives it as ParentId.
        ''' </summary>
        Protected Overrides Sub Child_Update(ParamArray parameters As Object())
            MyBase.Child_Update(DirectCast(parameters(0), Product).Id)
        End Sub

#End Region


    End Class

End Namespace
