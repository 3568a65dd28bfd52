' Defines an editable unit-of-measure child and its list, which sit under a StructuredProduct. The
' list is created or fetched as a child of the product and exposes that product as RootParent.
' Each item reaches the product through Parent.RootParent to get the default unit, the
' serial-tracking flag and write permission. Validation rules on UnitOfMeasureId check that the
' unit is valid, not duplicated in the list, derived from the default unit, and whole-numbered for
' tracked products. On save, the data portal calls Child_Insert, Child_Update or Child_DeleteSelf
' with the owning product; insert and update share one merge procedure that returns the stored id.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory

    <Serializable()>
    Public NotInheritable Class StructuredProductUnitOfMeasure
        Inherits CalvefenGeneralBusinessBase(Of StructuredProductUnitOfMeasure)

#Region " Create & Initialisation "

        Private Sub New()
            DisableIEditableObject = True
        End Sub

#End Region

#Region " Business Properties & Methods "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        <Required()> _
        Public Property UnitOfMeasureId As Integer
            Get
                Return GetProperty(_UnitOfMeasureIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_UnitOfMeasureIdProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _UnitOfMeasureIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasureId)

        ''' <summary>
        ''' Calculated, not stored: True when this unit equals the product's default. Without a
        ''' product, DefaultUOM returns 0, so IsDefault is True only when UnitOfMeasureId is 0.
        ''' </summary>
        Public ReadOnly Property IsDefault As Boolean
            Get
                Return UnitOfMeasureId = DefaultUOM()
            End Get
        End Property

        Public Property CanSell As Boolean
            Get
                Return GetProperty(_CanSellProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_CanSellProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CanSellProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanSell)

        Public Property CanPurchase As Boolean
            Get
                Return GetProperty(_CanPurchaseProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_CanPurchaseProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CanPurchaseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanPurchase)

        Private Function DefaultUOM() As Integer
            ' Returns the product's DefaultUOM only when this item sits in a
            ' StructuredProductUnitOfMeasureList that has a product; otherwise Nothing, which is 0
            ' for an Integer result.
            If TypeOf Parent Is StructuredProductUnitOfMeasureList AndAlso Not DirectCast(Parent, StructuredProductUnitOfMeasureList).RootParent Is Nothing Then
                Return DirectCast(Parent, StructuredProductUnitOfMeasureList).RootParent.DefaultUOM
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Reads the stored default for a product from the row flagged IsDefault = 1; the query
        ''' does not use the in-memory list.
        ''' </summary>
        Friend Shared Function GetDefaultUnitOfMeasure(structuredProductId As Integer) As Integer
            Return ScalarCommand.Execute(Of Integer)(String.Format("SELECT {0} FROM {1} WHERE {2} = @StructuredProductId and {3} = 1",
                                                                    "UnitOfMeasureId", "[ic].[StructuredProductUnitOfMeasure]", "StructuredProductId", "IsDefault"),
                                                     "@StructuredProductId", structuredProductId)
        End Function

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' When the item is in a list that has a product, write permission comes from the
            ' product's CanWriteProperty with an empty name. Every property of the item therefore
            ' follows the product's rule, whatever propertyName is.
            If Not Parent Is Nothing AndAlso Not DirectCast(Parent, StructuredProductUnitOfMeasureList).RootParent Is Nothing Then
                Return DirectCast(Parent, StructuredProductUnitOfMeasureList).RootParent.CanWriteProperty("")
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Three rules on UnitOfMeasureId get explicit priorities 1, 2 and 3.
            ' CheckProductIsTracked is added without one and so uses the default priority.
            ValidationRules.AddRule(AddressOf CommonRules.ValidUnitOfMeasure, _UnitOfMeasureIdProperty, 1)
            ValidationRules.AddRule(Of StructuredProductUnitOfMeasure)(AddressOf CheckDuplicates, _UnitOfMeasureIdProperty, 2)
            ValidationRules.AddRule(Of StructuredProductUnitOfMeasure)(AddressOf ValidUnitOfMeasureToDefault, _UnitOfMeasureIdProperty, 3)
            ValidationRules.AddRule(Of StructuredProductUnitOfMeasure)(AddressOf CheckProductIsTracked, _UnitOfMeasureIdProperty)
        End Sub

        ''' <summary>
        ''' For a serial-tracked product the unit must hold a whole number of units. 2.5 gives
        ''' ceiling 3 and floor 2, which differ, so the rule fails; 12 gives 12 and 12, so it
        ''' passes. Each run loads the unit's details by id.
        ''' </summary>
        Private Shared Function CheckProductIsTracked(target As StructuredProductUnitOfMeasure, e As Csla.Validation.RuleArgs) As Boolean

            Dim parentList = TryCast(target.Parent, StructuredProductUnitOfMeasureList)
            If parentList IsNot Nothing Then
                Dim product = parentList.RootParent
                If product IsNot Nothing AndAlso product.IsSerialTracked Then
                    Dim numberOfUnits = UnitOfMeasureDetailInfo.GetObject(target.UnitOfMeasureId).NumberOfUnits
                    If Decimal.Compare(Decimal.Ceiling(numberOfUnits), Decimal.Floor(numberOfUnits)) <> 0 Then
                        e.Description = "Only unit of measures in whole numbers are allowed if product is tracked."
                        Return False
                    End If
                End If
            End If

            Return True
        End Function

        Private Shared Function CheckDuplicates(target As StructuredProductUnitOfMeasure, e As Csla.Validation.RuleArgs) As Boolean

            ' Compares against every item in the parent list, excluding the item itself by Id.
            ' This works for unsaved items because Child_Create gives each new item an Id from
            ' GetNextId.
            If Not target.Parent Is Nothing Then
                For Each _StructuredProductUnitOfMeasure In DirectCast(target.Parent, StructuredProductUnitOfMeasureList)

                    If ((target.UnitOfMeasureId = _StructuredProductUnitOfMeasure.UnitOfMeasureId) AndAlso (target.Id <> _StructuredProductUnitOfMeasure.Id)) Then
                        e.Description = "Duplicate units of measure are not allowed"
                        Return False
                    End If
                Next
            End If

            Return True
        End Function

        Public Shared Function ValidUnitOfMeasureToDefault(target As StructuredProductUnitOfMeasure, e As Csla.Validation.RuleArgs) As Boolean
            'Ensure all units of measures lead back to default. So any 'BASE' generated uoms have their base default uoms
            Dim currentUOM = UnitOfMeasureDetailInfo.GetObject(target.UnitOfMeasureId)

            ' The default item is exempt. Any other item must report, through HasBaseOf, that it
            ' is built on the product's default: with default 5, unit 7 passes only if
            ' HasBaseOf(5) is True for unit 7.
            If Not target.IsDefault AndAlso Not currentUOM.HasBaseOf(target.DefaultUOM()) Then

                e.Description = "Units of measure are required to made from the default unit of measure or it's base."
                Return False

            End If

            Return True

        End Function

#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As StructuredProductUnitOfMeasure
            Return DataPortal.FetchChild(Of StructuredProductUnitOfMeasure)(dr)
        End Function

        Friend Shared Function NewObject() As StructuredProductUnitOfMeasure
            ' Child_Create runs through the data portal, which gives the new item an Id and sets
            ' both flags to True.
            Return DataPortal.CreateChild(Of StructuredProductUnitOfMeasure)()
        End Function

#End Region

#Region " Data Access "

        Protected Overrides Sub Child_Create()
            ' Gives the item an Id before it is saved. CheckDuplicates uses that Id to tell items
            ' apart, and DoInsertUpdate sends it to the merge procedure.
            MyBase.LoadProperty(_IdProperty, GetNextId)

            ' New units are allowed for both purchase and sale until changed.
            LoadProperty(_CanPurchaseProperty, True)
            LoadProperty(_CanSellProperty, True)

            ' Runs the base creation after the values are loaded.
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("StructuredProductUnitOfMeasureId"))
                LoadProperty(_UnitOfMeasureIdProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_CanSellProperty, .GetBoolean("CanSell"))
                LoadProperty(_CanPurchaseProperty, .GetBoolean("CanPurchase"))
            End With
        End Sub

        ''' <summary>
        ''' Insert and update run the same merge procedure, so whether a row is added or changed is
        ''' decided in the database.
        ''' </summary>
        Private Sub Child_Insert(Parent As StructuredProduct)
            DoInsertUpdate(Parent)
        End Sub

        Private Sub Child_Update(Parent As StructuredProduct)
            DoInsertUpdate(Parent)
        End Sub

        Private Sub Child_DeleteSelf(Parent As StructuredProduct)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteStructuredProductUnitOfMeasure]"

                    ' Deletes by the stored id; the owning product parameter is not used.
                    cmd.Parameters.AddWithValue("@StructuredProductUnitOfMeasureId", ReadProperty(_IdProperty))

                    cmd.ExecuteNonQuery()
                End Using
            End Using

        End Sub

        Private Sub DoInsertUpdate(Parent As StructuredProduct)

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[mergeStructuredProductUnitOfMeasure]"

                    ' InputOutput sends the current Id, which may be the temporary one from
                    ' Child_Create, and receives the id the procedure leaves in the parameter.
                    Dim param_id = New SqlClient.SqlParameter("@StructuredProductUnitOfMeasureId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Id}

                    ' Property reads inside this block skip authorization checks, so
                    ' CanWriteProperty and read rules cannot block the save.
                    Using BypassPropertyChecks

                        With cmd

                            .Parameters.Add(param_id)
                            .Parameters.AddWithValue("@StructuredProductId", Parent.Id)
                            .Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasureId)
                            ' IsDefault is recalculated from the product at save time, so a change
                            ' to the product's default unit changes which row is flagged.
                            .Parameters.AddWithValue("@IsDefault", IsDefault)
                            .Parameters.AddWithValue("@CanSell", CanSell)
                            .Parameters.AddWithValue("@CanPurchase", CanPurchase)

                            .ExecuteNonQuery()

                            ' The returned id replaces the temporary one; LoadProperty sets it
                            ' without running rules or raising change notifications.
                            MyBase.LoadProperty(_IdProperty, Convert.ToInt32(param_id.Value))

                        End With

                    End Using
                End Using
            End Using

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Holds the units of measure for one structured product and links its items to that product.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class StructuredProductUnitOfMeasureList
        Inherits CalvefenBusinessListBase(Of StructuredProductUnitOfMeasureList, StructuredProductUnitOfMeasure)

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Friend Shared Function GetList(parentId As Integer) As StructuredProductUnitOfMeasureList
            ' The data portal runs Child_Fetch with the product id.
            Return DataPortal.FetchChild(Of StructuredProductUnitOfMeasureList)(parentId)
        End Function

        Friend Shared Function NewList() As StructuredProductUnitOfMeasureList
            Return DataPortal.CreateChild(Of StructuredProductUnitOfMeasureList)()
        End Function

        ''' <summary>
        ''' Creates items through the data portal so that each gets a fresh Id and default flags;
        ''' adding to the list gives it this list as Parent.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim _StructuredProductUnitOfMeasure As StructuredProductUnitOfMeasure = StructuredProductUnitOfMeasure.NewObject
            Add(_StructuredProductUnitOfMeasure)
            Return _StructuredProductUnitOfMeasure
        End Function

        ''' <summary>
        ''' Re-runs every item's rules. The duplicate and default rules depend on other items and on
        ''' the product, and a change elsewhere does not re-run them by itself.
        ''' </summary>
        Public Sub ValidateList()
            For Each _StructuredProductUnitOfMeasure In Me
                _StructuredProductUnitOfMeasure.CheckRules()
            Next
        End Sub

        Friend ReadOnly Property RootParent() As StructuredProduct
            Get
                ' Nothing when the list's parent is not a StructuredProduct; the item methods
                ' check for that before using it.
                Return TryCast(Parent, StructuredProduct)
            End Get
        End Property

        Private Overloads Sub Child_Create()
            MyBase.Child_Create()
        End Sub

#End Region

#Region " Data Access "

        Private Shadows Sub Child_Fetch(parentId As Integer)

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text

                    ' Puts the default unit first and then orders the remaining units by id,
                    ' oldest first.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @StructuredProductId  ORDER BY {2} DESC, {3} ASC", "[ic].[StructuredProductUnitOfMeasure]", "StructuredProductId", "IsDefault", "StructuredProductUnitOfMeasureId")

                    cmd.Parameters.AddWithValue("@StructuredProductId", parentId)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Each row becomes one item through GetObject, which reads the current
                        ' row.
                        Do While edr.Read
                            Add(StructuredProductUnitOfMeasure.GetObject(edr))
                        Loop
                    End Using

                End Using
            End Using

        End Sub

#End Region

    End Class

End Namespace
