' Defines a barcode entry for a product and the child list that holds a product's barcodes, with
' validation and database access for both. The validation rules reach the owning Product through
' the list's RootParent to check locations and units of measure against that product's own
' assignments. The same path lets them reject barcodes repeated in the list and warn about
' barcodes already stored on other products. The list loads rows by product id and builds each
' entry from the shared reader. Saving goes through a merge stored procedure that returns the
' stored identity, and deleting goes through a separate stored procedure keyed on the entry's Id.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Collections.Generic
Imports Calvefen.Vision.Platform.Validation
Imports System.Data.SqlClient
Imports System.Linq

Namespace Inventory


''' <summary>
''' Child object of ProductBarcodeList; its rules assume that list as Parent and a Product above it.
''' </summary>
<Serializable()> _
Public Class ProductBarcode
    Inherits CalvefenGeneralBusinessBase(Of ProductBarcode)


#Region "Business Properties"

    ''' <summary>
    ''' Read-only to callers: set only by Child_Create, Child_Fetch and the value returned after a
    ''' save.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _BarcodeProperty As PropertyInfo(Of String) = RegisterProperty(Function(c) c.Barcode)
    <Required(), StringLength(50)>
    Public Property Barcode As String
        Get
            Return GetProperty(_BarcodeProperty)
        End Get
        Set(value As String)
            SetProperty(_BarcodeProperty, value)
        End Set
    End Property

    Friend Shared _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c) c.Location)
    Public Property Location As Integer
        Get
            Return GetProperty(_LocationProperty)
        End Get
        Set(value As Integer)
            SetProperty(_LocationProperty, value)
        End Set
    End Property

    Friend Shared _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c) c.UnitOfMeasure)
    Public Property UnitOfMeasure As Integer
        Get
            Return GetProperty(_UnitOfMeasureProperty)
        End Get
        Set(value As Integer)
            SetProperty(_UnitOfMeasureProperty, value)
        End Set
    End Property

#End Region

#Region " Business and Validation Rules "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Each rule is attached to one property, so it runs when that property changes.
        ValidationRules.AddRule(AddressOf IsValidLocation, _LocationProperty)
        ValidationRules.AddRule(AddressOf IsValidUOM, _UnitOfMeasureProperty)
        ValidationRules.AddRule(AddressOf CheckDuplicates, _BarcodeProperty)
    End Sub


    ''' <summary>
    ''' Zero means no location was chosen and passes. A check is only possible when the entry sits
    ''' in a list owned by a Product. Otherwise it also passes. Example: Location 5 with product
    ''' locations {3, 5} passes, and Location 7 fails.
    ''' </summary>
    Private Shared Function IsValidLocation(ByVal target As ProductBarcode, ByVal e As Csla.Validation.RuleArgs) As Boolean
        If target.Location = 0 Then
            Return True
        Else
            Dim ProductsList As ProductBarcodeList = TryCast(target.Parent, ProductBarcodeList)

            If ProductsList IsNot Nothing AndAlso ProductsList.RootParent IsNot Nothing Then
                ' The description is set before the check so that it is present when Any returns
                ' False.
                e.Description = "Location must be assigned to the product"
                Return ProductsList.RootParent.ProductLocations.Any(Function(o) o.LocationId = target.Location)
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Same pattern as IsValidLocation, using the product's units of measure. Zero also passes
    ''' here.
    ''' </summary>
    Private Shared Function IsValidUOM(ByVal target As ProductBarcode, ByVal e As Csla.Validation.RuleArgs) As Boolean
        If target.UnitOfMeasure = 0 Then
            Return True
        Else
            Dim ProductsList As ProductBarcodeList = TryCast(target.Parent, ProductBarcodeList)

            If ProductsList IsNot Nothing AndAlso ProductsList.RootParent IsNot Nothing Then
                e.Description = "Unit of Measure must be assigned to the product"
                Return ProductsList.RootParent.ProductUnitsOfMeasure.Any(Function(o) o.UnitOfMeasureId = target.UnitOfMeasure)
            Else
                Return True
            End If
        End If
    End Function


    ''' <summary>
    ''' Runs two checks in turn: a duplicate inside this product's list is an error, and a match on
    ''' another stored product is only a warning.
    ''' </summary>
    Private Shared Function CheckDuplicates(ByVal target As ProductBarcode, ByVal e As Csla.Validation.RuleArgs) As Boolean
        If target.Parent Is Nothing Then Return True

        'bypass self check in list
        Dim List As ProductBarcodeList = CType(target.Parent, ProductBarcodeList)
        ' The False argument makes the comparison case-sensitive, so "ABC" and "abc" do not clash.
        ' The Id test skips the entry itself, which relies on new entries getting distinct ids
        ' from Child_Create.
        If List.Any(Function(pl) String.Compare(target.Barcode, pl.Barcode, False) = 0 AndAlso target.Id <> pl.Id) Then
            e.Severity = Csla.Validation.RuleSeverity.Error
            e.Description = "Duplicate barcodes for this product is not allowed"
            Return False
        End If

        ' Without a Product there is no product id to exclude, so the database check is skipped.
        If List.RootParent Is Nothing Then Return True

        Dim Params As New Dictionary(Of String, Object)
        Params.Add("@Barcode", target.Barcode)
        Params.Add("@ProductId", CType(target.Parent, ProductBarcodeList).RootParent.Id)


        ' Casting both sides to VARBINARY compares raw bytes, so the match is exact regardless of
        ' column collation, consistent with the case-sensitive list check. It returns the other
        ' product's Code followed by its Description in parentheses.
        Dim OtherProduct As String = ScalarCommand.Execute(Of String)(String.Format("SELECT P.{0} + ' (' + P.{1} + ')'
                                                                      FROM {2} P 
                                                                     INNER JOIN {3} PB 
                                                                        ON P.{4} = PB.{5} 
                                                                     WHERE P.{6} <> @ProductId 
                                                                       AND CAST(PB.{7} AS VARBINARY(255)) = CAST(@Barcode AS VARBINARY(255))",
                                                                      {"Code", "Description", "[ic].[Product]", "[ic].[ProductBarcode]",
                                                                      "ProductId", "ProductId", "ProductId", "Barcode"}), Params)

        ' A non-empty result names the other product. It raises a Warning rather than the Error
        ' used for in-list duplicates.
        If OtherProduct <> String.Empty Then
            e.Severity = Csla.Validation.RuleSeverity.Warning
            e.Description = $"This barcode already exist on product {OtherProduct}"
            Return False
        End If

        Return True
    End Function

#End Region

    ''' <summary>
    ''' Private so that instances come only from the data portal factory methods below.
    ''' </summary>
    Private Sub New()
        ' Require use of factory method 
        DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' Builds an entry from the reader's current row through Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductBarcode
        Return DataPortal.FetchChild(Of ProductBarcode)(dr)
    End Function

    Friend Shared Function GetObject() As ProductBarcode
        Return DataPortal.CreateChild(Of ProductBarcode)()
    End Function

    ''' <summary>
    ''' New entries get an Id from GetNextId before saving. CheckDuplicates uses it to tell entries
    ''' apart, and DoInsertUpdate sends it to the merge procedure.
    ''' </summary>
    Protected Overrides Sub Child_Create()
        LoadProperty(_IdProperty, GetNextId())
        MyBase.Child_Create()


    End Sub


    ''' <summary>
    ''' Column names must match the ProductBarcode table, since the list selects all columns.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            LoadProperty(_IdProperty, .GetInteger("ProductBarcodeId"))
            LoadProperty(_BarcodeProperty, .GetString("Barcode"))
            LoadProperty(_LocationProperty, .GetInteger("LocationId"))
            LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
        End With

    End Sub

    ''' <summary>
    ''' Insert and update both call the same merge procedure, which decides from the sent Id what to
    ''' do.
    ''' </summary>
    Private Sub Child_Insert(ByVal parentId As Integer)
        DoInsertUpdate(parentId)
    End Sub

    Private Sub Child_Update(ByVal parentId As Integer)
        DoInsertUpdate(parentId)
    End Sub

    ''' <summary>
    ''' Deletion uses only this entry's Id, and the parent id goes unused.
    ''' </summary>
    Private Sub Child_DeleteSelf(ByVal ParentId As Integer)
        Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure

                cmd.CommandText = "[ic].[deleteProductBarcode]"
                ' create the command objects
                cmd.Parameters.AddWithValue("@ProductBarcodeId", ReadProperty(_IdProperty))

                ' run the command against the database
                cmd.ExecuteNonQuery()
            End Using
        End Using


    End Sub


    ''' <summary>
    ''' The Id parameter is InputOutput: it carries the current Id in and the stored row's Id back.
    ''' </summary>
    Private Sub DoInsertUpdate(ByVal ParentId As Integer)

        Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure

                cmd.CommandText = "[ic].[mergeProductBarcode]"
                ' create the command objects
                Dim paramId = New SqlParameter("@ProductBarcodeId", SqlDbType.Int)
                paramId.Direction = ParameterDirection.InputOutput
                paramId.Value = Me.Id

                ' add the parameters to the command object
                Using BypassPropertyChecks
                    With cmd
                        ' After ExecuteNonQuery the output value replaces Id, so a new entry's
                        ' temporary Id becomes the database identity.
                        .Parameters.Add(paramId)
                        .Parameters.AddWithValue("@ProductId", ParentId)
                        .Parameters.AddWithValue("@Barcode", Barcode)
                        .Parameters.AddWithValue("@LocationId", Location)
                        .Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                        ' run the insert/update against the database
                        .ExecuteNonQuery()
                        'Setting the identity value
                        LoadProperty(_IdProperty, Convert.ToInt32(paramId.Value))
                    End With
                End Using
            End Using
        End Using
    End Sub


End Class

''' <summary>
''' Child collection of a Product, holding that product's barcodes.
''' </summary>
<Serializable()> _
Public Class ProductBarcodeList
    Inherits CalvefenBusinessListBase(Of ProductBarcodeList, ProductBarcode)


    ''' <summary>
    ''' Nothing when the list is not owned by a Product. The barcode rules then skip every check
    ''' that needs the parent.
    ''' </summary>
    Friend ReadOnly Property RootParent As Product
        Get
            Return TryCast(Parent, Product)
        End Get
    End Property

    ''' <summary>
    ''' Goes through the data portal so that Child_Create gives the new entry its Id before it joins
    ''' the list.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
        Dim ProductBarcodeObj As ProductBarcode = DataPortal.CreateChild(Of ProductBarcode)()

        Add(ProductBarcodeObj)
        Return ProductBarcodeObj
    End Function


    Private Sub New()
        ' Require use of factory method

    End Sub

    ''' <summary>
    ''' A parentId below 1, such as 0 for an unsaved product, returns an empty list without touching
    ''' the database.
    ''' </summary>
    Friend Shared Function GetList(ByVal parentId As Integer) As ProductBarcodeList

        If parentId < 1 Then
            'return blank list

            Return DataPortal.CreateChild(Of ProductBarcodeList)()
        Else
            Return DataPortal.FetchChild(Of ProductBarcodeList)(parentId)
        End If
    End Function


    Private Sub Child_Create()
        MyBase.Child_Create()

    End Sub


    ''' <summary>
    ''' Adds one entry per row whose ProductId matches, in the order the reader returns them.
    ''' </summary>
    Private Sub Child_Fetch(ByVal ParentId As Integer)

        Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductId", "[ic].[ProductBarcode]", "ProductId")
                cmd.Parameters.AddWithValue("@ProductId", ParentId)

                Using ExtDr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                    'iterate through the list
                    While ExtDr.Read()
                        Me.Add(ProductBarcode.GetObject(ExtDr))
                    End While


                End Using
            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Expects the owning Product as the first argument and passes on its Id instead. That fits the
    ''' Integer parentId the barcode entries' save methods take.
    ''' </summary>
    Protected Overrides Sub Child_Update(ParamArray parameters As Object())
        MyBase.Child_Update(CType(parameters(0), Product).Id)
    End Sub

End Class

End Namespace
