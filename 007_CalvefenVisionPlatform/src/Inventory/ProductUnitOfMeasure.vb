' Represents one unit of measure that a product can use, with flags for whether it is the default
' and whether it can be sold or purchased. It lives as a child inside ProductUnitOfMeasureList,
' and its rules and write checks read that list and the list's Product. The rules reject
' duplicates among siblings, and they reject fractional units when the product is serial tracked.
' When the list belongs to a structured product, the unit cannot be changed. Insert and update
' both call one merge stored procedure, which sends back the stored key.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports System.Linq.Expressions
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Validation

Namespace Inventory

    <Serializable()> _
    Public Class ProductUnitOfMeasure
        Inherits CalvefenGeneralBusinessBase(Of ProductUnitOfMeasure)
        Implements ICloneAsNew

#Region "Properties"

        ''' <summary>
        ''' A new object gets its Id from GetNextId, and DoInsertUpdate replaces it with the key the
        ''' merge procedure returns. CheckDuplicates uses it to tell this item apart from its
        ''' siblings.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasureId)
        ''' <summary>
        ''' Three rules are attached to this property in AddBusinessRules.
        ''' </summary>
        <Required()>
        Public Property UnitOfMeasureId As Integer
            Get
                Return GetProperty(_UnitOfMeasureIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_UnitOfMeasureIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Public code cannot set this. Only Child_Create, which sets it to True when given a unit,
        ''' and Child_Fetch assign it.
        ''' </summary>
        Private Shared ReadOnly _IsDefaultProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsDefault)
        Public ReadOnly Property IsDefault As Boolean
            Get
                Return GetProperty(_IsDefaultProperty)
            End Get
        End Property

        Private Shared ReadOnly _CanSellProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanSell)
        Public Property CanSell As Boolean
            Get
                Return GetProperty(_CanSellProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CanSellProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CanPurchaseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanPurchase)
        Public Property CanPurchase As Boolean
            Get
                Return GetProperty(_CanPurchaseProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CanPurchaseProperty, value)
            End Set
        End Property

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Makes UnitOfMeasureId read-only while the parent list is managed by a structured
        ''' product. All other properties, and the same property on a standalone item, defer to the
        ''' base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName = _UnitOfMeasureIdProperty.Name Then
                Dim parentList = TryCast(Me.Parent, ProductUnitOfMeasureList)
                If parentList IsNot Nothing AndAlso parentList.IsCreatedFromStructuredProduct() Then Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Priority 5 puts these two rules after the serial-tracking rule, which uses the
            ' default priority, because CSLA runs rules in ascending priority order.
            ValidationRules.AddRule(Of ProductUnitOfMeasure)(AddressOf CheckDuplicates, _UnitOfMeasureIdProperty, 5)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidUnitOfMeasure, _UnitOfMeasureIdProperty, 5)
            ValidationRules.AddRule(Of ProductUnitOfMeasure)(AddressOf CheckProductIsTracked, _UnitOfMeasureIdProperty)
        End Sub

        ''' <summary>
        ''' Compares against every sibling in the parent list and skips this item by matching Id.
        ''' For example, items with Ids -1 and -2 that both use unit 3 each fail. An item with no
        ''' parent always passes.
        ''' </summary>
        Private Shared Function CheckDuplicates(target As ProductUnitOfMeasure, e As RuleArgs) As Boolean
            If target.Parent IsNot Nothing Then
                For Each item In CType(target.Parent, ProductUnitOfMeasureList)
                    If target.UnitOfMeasureId = item.UnitOfMeasureId AndAlso target.Id <> item.Id Then
                        e.Description = "Duplicate units of measure are not allowed"
                        Return False
                    End If
                Next
            End If

            Return True
        End Function

        ''' <summary>
        ''' Always passes for items with no parent list or with a structured-product list. Otherwise
        ''' it applies only when the owning product is serial tracked.
        ''' </summary>
        Private Shared Function CheckProductIsTracked(target As ProductUnitOfMeasure, e As RuleArgs) As Boolean
            Dim parentList = TryCast(target.Parent, ProductUnitOfMeasureList)
            If parentList IsNot Nothing Then
                If parentList.IsCreatedFromStructuredProduct() Then Return True

                Dim parent = parentList.RootParent
                If parent IsNot Nothing AndAlso parent.IsSerialTracked Then
                    ' Looks up the unit's detail each time the rule runs, so the result follows
                    ' the current UnitOfMeasureId.
                    Dim numberOfUnits = UnitOfMeasureDetailInfo.GetObject(target.UnitOfMeasureId).NumberOfUnits
                    ' A fractional amount has a ceiling and floor that differ: 2.5 gives 3 and 2
                    ' and fails, while 12 gives 12 and 12 and passes.
                    If Decimal.Compare(Decimal.Ceiling(numberOfUnits), Decimal.Floor(numberOfUnits)) <> 0 Then
                        e.Description = "Only unit of measures in whole numbers are allowed if product is serial tracked."
                        Return False
                    End If
                End If
            End If

            Return True
        End Function

#End Region

#Region "Factory Methods"

        Private Sub New()
            MyBase.New()
            ' require use of factory method
            Me.DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Creates a new item for the given unit with the default, sell and purchase flags all set
        ''' to True.
        ''' </summary>
        Friend Shared Function NewObject(unitOfMeasureId As Integer) As ProductUnitOfMeasure
            Return DataPortal.CreateChild(Of ProductUnitOfMeasure)(unitOfMeasureId)
        End Function

        Friend Shared Function GetObject(dr As Data.ExtendedSafeDataReader) As ProductUnitOfMeasure
            Return DataPortal.FetchChild(Of ProductUnitOfMeasure)(dr)
        End Function

        ''' <summary>
        ''' Passing 0 creates an item that has only a fresh Id and no unit or flags set.
        ''' </summary>
        Friend Shared Function GetObject() As ProductUnitOfMeasure
            Return DataPortal.CreateChild(Of ProductUnitOfMeasure)(0)
        End Function

#End Region

#Region "Data Access"

        Protected Overloads Sub Child_Create(unitOfMeasureId As Integer)

            ' The Id is assigned even when no unit is given, so every new item is distinct for
            ' CheckDuplicates.
            LoadProperty(_IdProperty, GetNextId)
            If unitOfMeasureId <> 0 Then
                LoadProperty(_UnitOfMeasureIdProperty, unitOfMeasureId)
                LoadProperty(_IsDefaultProperty, True)
                LoadProperty(_CanPurchaseProperty, True)
                LoadProperty(_CanSellProperty, True)
            End If
            ' Runs after the loads, so whatever the base does on create sees the filled-in values.
            MyBase.Child_Create()

        End Sub

        ''' <summary>
        ''' Maps one reader row to the properties, and the table key becomes Id.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("ProductUnitOfMeasureId"))
                LoadProperty(_UnitOfMeasureIdProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_IsDefaultProperty, .GetBoolean("IsDefault"))
                LoadProperty(_CanSellProperty, .GetBoolean("CanSell"))
                LoadProperty(_CanPurchaseProperty, .GetBoolean("CanPurchase"))

            End With

        End Sub

        ''' <summary>
        ''' Insert and update share the merge procedure, which receives the current Id and works out
        ''' which action applies.
        ''' </summary>
        Private Sub Child_Insert(ByVal parentId As Integer)
            DoInsertUpdate(parentId)
        End Sub

        Private Sub Child_Update(ByVal parentId As Integer)
            DoInsertUpdate(parentId)
        End Sub

        ''' <summary>
        ''' Deletes by the row's own Id.
        ''' </summary>
        Private Sub Child_DeleteSelf(ParentId As Integer)

            Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteProductUnitOfMeasure]"

                    cmd.Parameters.AddWithValue("@ProductUnitOfMeasureId", ReadProperty(_IdProperty))

                    cmd.ExecuteNonQuery()

                End Using

            End Using

        End Sub

        Private Sub DoInsertUpdate(ByVal ParentId As Integer)

            Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[mergeProductUnitOfMeasure]"

                    ' InputOutput sends the current Id and receives the key the procedure stores,
                    ' so later updates and deletes target the right row.
                    Dim param = New SqlClient.SqlParameter("@ProductUnitOfMeasureId", SqlDbType.Int)
                    param.Direction = ParameterDirection.InputOutput
                    param.Value = Me.Id

                    ' Lets the property getters be read here without the usual property checks.
                    Using BypassPropertyChecks

                        With cmd

                            .Parameters.Add(param)
                            .Parameters.AddWithValue("@ProductId", ParentId)
                            .Parameters.AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasureId)
                            .Parameters.AddWithValue("@IsDefault", Me.IsDefault)
                            .Parameters.AddWithValue("@CanSell", Me.CanSell)
                            .Parameters.AddWithValue("@CanPurchase", Me.CanPurchase)

                            .ExecuteNonQuery()

                            ' Replaces any Id from GetNextId with the stored key once the command
                            ' completes.
                            LoadProperty(_IdProperty, Convert.ToInt32(param.Value))

                        End With

                    End Using

                End Using

            End Using

        End Sub

#End Region

        ''' <summary>
        ''' Marks the copy as new and gives it a fresh Id, so its next save merges as a separate row
        ''' and it does not match the source in CheckDuplicates.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            Me.MarkNew()
            LoadProperty(_IdProperty, GetNextId)
        End Sub

    End Class

End Namespace
