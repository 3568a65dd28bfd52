' Holds the detail rows of a special price and builds them in three ways: a database fetch keyed
' by the parent's id, a create that starts with one blank row, and an import that turns one reader
' row of text columns into a validated row. The import gathers every validation message before
' throwing once. It then either reprices matching rows, when overwriting, or adds a row through
' AddNew, which routes to AddNewCore and needs the parent to be a SpecialPrice for its table type.
' OnListChanged rebuilds a row in place when its CustomerType or ProductType changes, with list
' events muted during the swap. Saving hands the parent's Id to the base update.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors

''' <summary>
''' Serializable so the list and its rows can travel through the CSLA data portal.
''' </summary>
<Serializable()> _
Public NotInheritable Class SpecialPriceDetailList
    Inherits CalvefenBusinessListBase(Of SpecialPriceDetailList, SpecialPriceDetail)

    ''' <summary>
    ''' Imports one row of a text source by reading, validating, resolving and then storing it.
    ''' CustomerList and ItemsList must be Hashtables keyed by upper-cased code, or the casts below
    ''' fail. StructureTypeId is resolved by the caller and checked only for the Structure product
    ''' type. On any problem it throws one Exception joining all messages before the list is
    ''' touched.
    ''' </summary>
    Public Sub ImportTransactionLine(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal Overwrite As Boolean, ByVal CustomerList As Object, ByVal ItemsList As Object, ByVal CurrencyList As Common.CurrencyLookupInfoList, ByVal StructureTypeId As Integer)

        Dim eText As String = ""
        ' Every column is read as text, so conversion problems surface as validation messages
        ' below instead of reader errors.
        Dim AccountType As String = edr.ParseString("AccountType")
        Dim Customer As String = edr.ParseString("Customer")
        Dim ProductType As String = edr.ParseString("ProductType")
        Dim StructureType As String = edr.ParseString("StructureType")

        Dim Product As String = edr.ParseString("Product")
        Dim Currency As String = edr.ParseString("Currency")
        Dim Quantity As String = edr.ParseString("Quantity")
        Dim Value As String = edr.ParseString("Value")

        Dim readStructureType As Boolean = False

        ' This is an exact, case-sensitive comparison, unlike the ignore-case enum parse below,
        ' and only this spelling turns on the Structure Type checks.
        If ProductType = "Structure" Then
            readStructureType = True
        End If

        'validate first
        If String.IsNullOrWhiteSpace(AccountType) Then
            ' Each check appends to eText instead of returning, so one bad row reports all its
            ' problems at once.
            eText = AppendError(eText, "No value was provided for Account")
        End If
        If String.IsNullOrWhiteSpace(Customer) Then
            eText = AppendError(eText, "No value was provided for Customer")
        End If
        If String.IsNullOrWhiteSpace(ProductType) Then
            eText = AppendError(eText, "No value was provided for Product Type")
        End If
        If String.IsNullOrWhiteSpace(Product) Then
            eText = AppendError(eText, "No value was provided for Item")
        End If
        If String.IsNullOrWhiteSpace(Currency) Then
            eText = AppendError(eText, "No value was provided for Currency")
        End If
        If String.IsNullOrWhiteSpace(Quantity) Then
            eText = AppendError(eText, "No value was provided for Quantity")
        End If
        If String.IsNullOrWhiteSpace(Value) Then
            eText = AppendError(eText, "No value was provided for Value")
        End If
        ' Empty text was already reported above, so this flags only text that is present but not
        ' numeric; no value is reported twice.
        If Not String.IsNullOrWhiteSpace(Quantity) AndAlso Not IsNumeric(Quantity) Then
            eText = AppendError(eText, (String.Format("Value {0} is not numeric for Quantity", Quantity)))
        End If
        If Not String.IsNullOrWhiteSpace(Value) AndAlso Not IsNumeric(Value) Then
            eText = AppendError(eText, (String.Format("Value {0} is not numeric for Value", Value)))
        End If

        ' Structure Type is required only when ProductType is exactly Structure.
        If readStructureType AndAlso String.IsNullOrWhiteSpace(StructureType) Then
            eText = AppendError(eText, "No value was provided for Structure Type")
        End If

        Dim AccountTypeValue As Enumerations.SpecialPriceAccountType
        ' A parse failure counts only for non-empty text, since empty was reported above; on
        ' failure AccountTypeValue keeps the enum default.
        If Not System.Enum.TryParse(AccountType.ToFieldName(), True, AccountTypeValue) AndAlso Not String.IsNullOrWhiteSpace(AccountType) Then
            eText = AppendError(eText, (String.Format("Value {0} is not a valid value for Account", AccountType)))
        End If

        ' The Hashtable returns Nothing for a code with no entry, which converts to 0, and the
        ' CustomerID check below reports that as invalid.
        Dim CustomerID As Integer = CTypeDynamic(Of Integer)(CType(CustomerList, Hashtable)(Customer.ToUpperInvariant()))
        Dim ProductTypeValue As Enumerations.SpecialPriceProductType
        If Not System.Enum.TryParse(ProductType.ToFieldName(), True, ProductTypeValue) AndAlso Not String.IsNullOrWhiteSpace(ProductType) Then
            eText = AppendError(eText, (String.Format("Value {0} is not a valid value for Product Type", ProductType)))
        End If
        ' The product code is looked up in ItemsList the same way whatever ProductType is; a
        ' missing code gives 0.
        Dim ProductID As Integer = CTypeDynamic(Of Integer)(CType(ItemsList, Hashtable)(Product.ToUpperInvariant()))

        Dim CurrencyID As Integer = 0
        ' Currency is matched on Code with a current-culture, ignore-case comparison against the
        ' Currency column read again from the reader; no match leaves CurrencyID at 0.
        Dim cur = CurrencyList.FirstOrDefault(Function(obj) obj.Code.Equals(edr.ParseString("Currency"), _
                                                                        StringComparison.CurrentCultureIgnoreCase))
        If (cur IsNot Nothing) Then CurrencyID = cur.Id

        Dim Qty As Decimal = 0.00
        ' TryParse leaves 0 when the text cannot be read as a Decimal, which is then an error.
        If Not Decimal.TryParse(Quantity, Qty) AndAlso Not String.IsNullOrWhiteSpace(Quantity) AndAlso IsNumeric(Quantity) Then
            ' This is reached only when IsNumeric accepts the text but Decimal.TryParse rejects
            ' it, because text failing both was already reported as not numeric.
            eText = AppendError(eText, (String.Format("Value {0} is not numeric for Quantity", Quantity)))
        End If
        ' Value follows the same rule as Quantity: reported here only when IsNumeric and
        ' Decimal.TryParse disagree.
        Dim Val As Decimal = 0.00
        If Not Decimal.TryParse(Value, Val) AndAlso Not String.IsNullOrWhiteSpace(Value) AndAlso IsNumeric(Value) Then
            eText = AppendError(eText, (String.Format("Value {0} is not numeric for Value", Value)))
        End If

        ' A zero id means the lookup above found nothing, and it is reported only when the source
        ' text was non-empty, so an empty column gets just its "No value" message.
        If CustomerID = 0 AndAlso Not String.IsNullOrWhiteSpace(Customer) Then eText = AppendError(eText, (String.Format("Value {0} is not a valid value for Customer", Customer)))
        If ProductID = 0 AndAlso Not String.IsNullOrWhiteSpace(Product) Then eText = AppendError(eText, (String.Format("Value {0} is not a valid value for {1} (product column)", Product, ProductType.ToFriendlyName)))
        If CurrencyID = 0 AndAlso Not String.IsNullOrWhiteSpace(Currency) Then eText = AppendError(eText, (String.Format("Value {0} is not a valid value for Currency", Currency)))
        ' StructureTypeId comes from the caller, so a 0 here with non-empty StructureType text is
        ' reported as an unknown structure type.
        If readStructureType AndAlso StructureTypeId = 0 AndAlso Not String.IsNullOrWhiteSpace(StructureType) Then eText = AppendError(eText, (String.Format("Value {0} is not a valid value for Structure Type", StructureType)))

        ' Example: an empty Customer with Quantity "abc" throws "No value was provided for
        ' Customer, Value abc is not numeric for Quantity". The customer lookup error is not added
        ' because the text was empty, and nothing in the list has changed yet.
        If Not String.IsNullOrWhiteSpace(eText) Then Throw New System.Exception(eText)

        ' With Overwrite, a match reprices existing rows and returns before any new row is added;
        ' without it, or when nothing matches, a new row is added even if an identical one exists.
        If Overwrite Then
            'Search through and try to find the duplicate entry - needs to match
            'account, Customer joined on, product joined on, currency, quantity + price (shared)
            If UpdateDuplicateLines(AccountTypeValue, CustomerID, ProductID, ProductTypeValue, CurrencyID, Qty, Val) Then Return
        End If

        'No duplicate was found, or we aren't overwriting.. add new line 
        Dim newDetail As SpecialPriceDetail = Me.AddNew()
        ' AddNew goes through AddNewCore, so the row is already in the list with the parent's
        ' table type before these fields are set.
        newDetail.CustomerType = AccountTypeValue
        newDetail.CustomerAccountId = CustomerID
        newDetail.ProductType = ProductTypeValue
        ' StructureTypeId and Currency are written only when CanWriteProperty allows; otherwise
        ' they keep the values the new row started with.
        If newDetail.CanWriteProperty("StructureTypeId") Then
            newDetail.StructureTypeId = StructureTypeId
        End If
        newDetail.ProductAccountId = ProductID
        newDetail.Quantity = Qty
        newDetail.Value = Val
        If (newDetail.CanWriteProperty("Currency")) Then newDetail.Currency = CurrencyID

    End Sub

    ''' <summary>
    ''' Joins messages with ", ", and an empty base returns AddError alone so the first message has
    ''' no leading separator; for example "A" then "B" gives "A, B".
    ''' </summary>
    Private Function AppendError(ByVal BaseError As String, ByVal AddError As String) As String
        If String.IsNullOrWhiteSpace(BaseError) Then
            Return AddError
        Else
            Return String.Format("{0}, {1}", BaseError, AddError)
        End If
    End Function

    ''' <summary>
    ''' Sets Value to Price on every row that equals the imported line on all six key fields and
    ''' returns True if at least one row changed. StructureTypeId is not part of the match. Quantity
    ''' is compared as Decimal, so 10 and 10.00 match.
    ''' </summary>
    Private Function UpdateDuplicateLines(ByVal AccountType As Enumerations.SpecialPriceAccountType, ByVal CustomerId As Integer, ByVal ItemId As Integer, ByVal ProductType As Enumerations.SpecialPriceProductType, ByVal CurrencyId As Integer, ByVal Quantity As Decimal, ByVal Price As Decimal) As Boolean

        ' Set from inside the lambda, so it stays False when no row matches.
        Dim HasUpdated As Boolean = False

        'Try to find the duplicates 
        Me.Where(Function(o As SpecialPriceDetail) _
                             o.CustomerAccountId = CustomerId AndAlso
                             o.ProductAccountId = ItemId AndAlso
                             o.Currency = CurrencyId AndAlso
                             o.Quantity = Quantity AndAlso
                             o.ProductType = ProductType AndAlso
                             o.CustomerType = AccountType _
                    ).ToList.ForEach(Sub(obj As SpecialPriceDetail)
                                         ' Every match is updated, not just the first, so
                                         ' duplicate rows all receive the new price.
                                         obj.Value = Price
                                         HasUpdated = True
                                     End Sub)

        Return HasUpdated

    End Function

#Region " Constructors "

    ''' <summary>
    ''' Private, so lists are made only through GetList and the data portal.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region

#Region "Overrides"

    ''' <summary>
    ''' AddNew calls this. The cast requires Parent to be a SpecialPrice, whose TableType the new
    ''' row takes; MyBase.Add places it in the list, and the same object is returned.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object

        Dim o = SpecialPriceDetail.GetObject(CType(Me.Parent, SpecialPrice).TableType)

        MyBase.Add(o)

        Return o

    End Function

    ''' <summary>
    ''' Runs the base handling first. Then, for an ItemChanged event on CustomerType or ProductType,
    ''' it swaps the row at e.NewIndex for an object that SpecialPriceDetail.NewObject builds from
    ''' the old row, its TableType and a type value chosen per case. A value not named in a Select
    ''' Case leaves the row as it is.
    ''' </summary>
    Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)

        MyBase.OnListChanged(e)

        If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged Then

            ' Muted so the RemoveAt and InsertItem below raise no ListChanged events of their own
            ' and do not re-enter this handler mid-swap.
            Me.RaiseListChangedEvents = False

            ' Captured before removal because the replacement is built from this object.
            Dim old As SpecialPriceDetail = Me.Item(e.NewIndex)

            If e.PropertyDescriptor.Name = "CustomerType" Then

                Select Case Me.Item(e.NewIndex).CustomerType

                    Case Enumerations.SpecialPriceAccountType.Account
                        ' Removing and then inserting at the same index keeps the row's position
                        ' in the list.
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(old, old.TableType, Enumerations.SpecialPriceAccountType.Group))

                    Case Enumerations.SpecialPriceAccountType.Group
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(old, old.TableType, Enumerations.SpecialPriceAccountType.Account))

                    Case Enumerations.SpecialPriceAccountType.SortCode
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(old, old.TableType, Enumerations.SpecialPriceAccountType.SortCode))

                End Select

            ElseIf e.PropertyDescriptor.Name = "ProductType" Then

                ' Each product type case rebuilds the row the same way as the customer type cases
                ' above.
                Select Case Me.Item(e.NewIndex).ProductType

                    Case Enumerations.SpecialPriceProductType.Product
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(old, old.TableType, Enumerations.SpecialPriceProductType.Group))

                    Case Enumerations.SpecialPriceProductType.Group
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(old, old.TableType, Enumerations.SpecialPriceProductType.Product))

                    Case Enumerations.SpecialPriceProductType.SortCode
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(old, old.TableType, Enumerations.SpecialPriceProductType.SortCode))

                    Case Enumerations.SpecialPriceProductType.Structure
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(old, old.TableType, Enumerations.SpecialPriceProductType.Structure))

                    Case Enumerations.SpecialPriceProductType.StructuredProduct
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(old, old.TableType, Enumerations.SpecialPriceProductType.StructuredProduct))

                    Case Enumerations.SpecialPriceProductType.ProductStructure
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(old, old.TableType, Enumerations.SpecialPriceProductType.ProductStructure))

                End Select

            End If

            ' Restored whether or not any case matched, so later edits are reported again.
            Me.RaiseListChangedEvents = True

        End If

    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' A parentId below 1 is treated as having no stored rows, so a new list is created for the
    ''' table type; otherwise the rows are fetched for that parent.
    ''' </summary>
    Friend Shared Function GetList(ByVal parentId As Integer, ByVal tableType As Enumerations.SpecialPriceTableType) As SpecialPriceDetailList

        If parentId < 1 Then
            Return DataPortal.CreateChild(Of SpecialPriceDetailList)(tableType)
        Else
            Return DataPortal.FetchChild(Of SpecialPriceDetailList)(parentId, tableType)
        End If

    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Starts the list with one blank row of the given table type, not an empty list.
    ''' </summary>
    Private Sub Child_Create(ByVal tableType As Enumerations.SpecialPriceTableType)
        MyBase.Child_Create()
        'Creates a new - special prices don't get pre-populated
        Me.Add(SpecialPriceDetail.GetObject(tableType))
    End Sub

    ''' <summary>
    ''' Reads all detail rows of the parent in one query and builds one row per record. Left outer
    ''' joins add each referenced record's Code as an alias column; a row whose reference column is
    ''' null is still returned, with that code column null.
    ''' </summary>
    Private Sub Child_Fetch(ByVal ParentId As Integer, ByVal tableType As Enumerations.SpecialPriceTableType)

        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' Only fixed schema, table and column names are formatted into the text, and the
                ' parent id travels as the @ParentId parameter. The structure type join goes
                ' through the structure alias S, not the detail row, and also returns its
                ' StructureTypeId.
                cmd.CommandText = String.Format("SELECT SPDL.*, " & vbNewLine &
                                                "                                     CUST.{0} as CustomerCode, " & vbNewLine &
                                                "                                     CS.{1} as CustomerSortCode, " & vbNewLine &
                                                "                                     CG.{2} as CustomerGroupCode," & vbNewLine &
                                                "                                     P.{3} as ProductCode," & vbNewLine &
                                                "                                     PSC.{4} as ProductSortCode," & vbNewLine &
                                                "                                     PG.{5} as ProductGroupCode," & vbNewLine &
                                                "															       PS.{6} as ProductStructureCode, " & vbNewLine &
                                                "                                     SP.{7} as StructuredProductCode, " & vbNewLine &
                                                "                                     S.{8} as StructureCode," & vbNewLine &
                                                "                                     ST.{9} as StructureTypeCode," & vbNewLine &
                                                "                                     ST.{10}" & vbNewLine &
                                                "	                              FROM {11} SPDL " & vbNewLine &
                                                "                                LEFT OUTER JOIN {12} CUST " & vbNewLine &
                                                "                                  ON SPDL.{13} = CUST.{14}" & vbNewLine &
                                                "          									  	LEFT OUTER JOIN {15} CS " & vbNewLine &
                                                "                                  ON SPDL.{16} = CS.{17}" & vbNewLine &
                                                "          										  LEFT OUTER JOIN {18} CG " & vbNewLine &
                                                "                                  ON SPDL.{19} = CG.{20}" & vbNewLine &
                                                "                                LEFT OUTER JOIN {21} P " & vbNewLine &
                                                "                                  ON SPDL.{22} = P.{23} " & vbNewLine &
                                                "            										LEFT OUTER JOIN {24} PG " & vbNewLine &
                                                "                                  ON SPDL.{25} = PG.{26} " & vbNewLine &
                                                "             										LEFT OUTER JOIN {27} PSC " & vbNewLine &
                                                "                                  ON SPDL.{28}  = PSC.{29}" & vbNewLine &
                                                "                                LEFT OUTER JOIN {30} PS " & vbNewLine &
                                                "                                  ON SPDL.{31} = PS.{32} " & vbNewLine &
                                                "                                LEFT OUTER JOIN {33} SP " & vbNewLine &
                                                "                                  ON SPDL.{34} = SP.{35} " & vbNewLine &
                                                "                                LEFT OUTER JOIN {36} S " & vbNewLine &
                                                "                                  ON SPDL.{37} = S.{38} " & vbNewLine &
                                                "                                LEFT OUTER JOIN {39} ST" & vbNewLine &
                                                "                                  ON S.{40} = ST.{41}" & vbNewLine &
                                                "                               WHERE {42} = {43} ",
                                                "Code",
                                                "Code",
                                                "Code",
                                                "Code",
                                                "Code",
                                                "Code",
                                                "Code",
                                                "Code",
                                                "Code",
                                                "Code",
                                                "StructureTypeId",
                                                "[dr].[SpecialPriceDetail]",
                                                "[dr].[Customer]",
                                                "CustomerId",
                                                "CustomerId",
                                                "[cm].[SortCode]",
                                                "CustomerSortCodeId",
                                                "SortCodeId",
                                                "[dr].[CustomerGroup]",
                                                "CustomerGroupId",
                                                "CustomerGroupId",
                                                "[ic].[Product]",
                                                "ProductId",
                                                "ProductId",
                                                "[ic].[ProductGroup]",
                                                "ProductGroupId",
                                                "ProductGroupId",
                                                "[cm].[SortCode]",
                                                "ProductSortCodeId",
                                                "SortCodeId",
                                                "[ic].[ProductStructure]",
                                                "ProductStructureId",
                                                "ProductStructureId",
                                                "[ic].[StructuredProduct]",
                                                "StructuredProductId",
                                                "StructuredProductId",
                                                "[ic].[Structure]",
                                                "StructureId",
                                                "StructureId",
                                                "[ic].[StructureType]",
                                                "StructureTypeId",
                                                "StructureTypeId",
                                                "SpecialPriceId",
                                                "@ParentId")
                ' AddWithValue infers the parameter type from the Integer ParentId.
                cmd.Parameters.AddWithValue("@ParentId", ParentId)

                'Filter by structured stock if disabled
                If Not Licensing.LicenseRights.ModuleRights.HasStructuredStock Then

                    ' Without the structured stock module, rows that refer to a product structure,
                    ' structured product or structure are dropped. ISNULL turns a null reference
                    ' into 0, so rows without one are kept. These clauses must be appended before
                    ' Order By.
                    cmd.CommandText = String.Format("{0} AND ISNULL(SPDL.{1},0) = 0 ",
                                                    cmd.CommandText,
                                                    "ProductStructureId")

                    cmd.CommandText = String.Format("{0} AND ISNULL(SPDL.{1},0) = 0 ",
                                                    cmd.CommandText,
                                                    "StructuredProductId")

                    cmd.CommandText = String.Format("{0} AND ISNULL(SPDL.{1},0) = 0 ",
                                                    cmd.CommandText,
                                                    "StructureId")

                End If

                ' Appended last because ORDER BY must follow the WHERE clause, so rows come back
                ' in ascending quantity.
                cmd.CommandText = String.Format("{0} Order By SPDL.{1} ",
                    cmd.CommandText,
                    "Quantity")

                ' Each record becomes one row through GetObject with the list's table type; the
                ' Using blocks close the reader, command and connection even when an error occurs.
                Using edr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

                    Do While edr.Read
                        Me.Add(SpecialPriceDetail.GetObject(edr, tableType))
                    Loop

                End Using

            End Using

        End Using

    End Sub

    Protected Overrides Sub Child_Update(ByVal ParamArray parameters() As Object)
        ' The first parameter must be the SpecialPrice parent, or the cast fails, and only its Id
        ' is passed on to the base update.
        MyBase.Child_Update(CType(parameters(0), SpecialPrice).Id)
    End Sub

#End Region

End Class

End Namespace
