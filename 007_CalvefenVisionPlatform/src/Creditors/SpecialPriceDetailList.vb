' Holds the detail lines of a special price and fills them from the database, from imported rows,
' or as a single blank line for a new price. ImportTransactionLine validates one imported row. It
' resolves supplier and item codes through hashtables the caller supplies and the currency through
' a lookup list. It then either rewrites matching lines via UpdateDuplicateLines or adds a new one
' through AddNew, which relies on the list's parent being a SpecialPrice. OnListChanged replaces
' an item with a rebuilt object whenever its supplier or product type is edited. GetList chooses
' between Child_Create and Child_Fetch, and Child_Update saves under the parent's Id.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Licensing

Namespace Creditors
<Serializable()> _
Public NotInheritable Class SpecialPriceDetailList
    Inherits CalvefenBusinessListBase(Of SpecialPriceDetailList, SpecialPriceDetail)


    ''' <summary>
    ''' Validates one imported row and then either updates existing lines or appends a new one.
    ''' Every check runs before anything is thrown, so the exception message lists all problems in
    ''' the row, and the list is left unchanged when any check fails. SupplierList and ItemsList
    ''' must be Hashtables keyed by upper-case code. StructureTypeId is resolved by the caller, not
    ''' read from the row.
    ''' </summary>
    Public Sub ImportTransactionLine(ByVal edr As ExtendedSafeDataReader, ByVal Overwrite As Boolean, ByVal SupplierList As Object, ByVal ItemsList As Object, ByVal CurrencyList As CurrencyLookupInfoList, ByVal StructureTypeId As Integer)

        Dim strSupplier As String = edr.ParseString("Supplier")
        Dim strProductType As String = edr.ParseString("ProductType")
        Dim strStructureType As String = edr.ParseString("StructureType")
        Dim StrItem As String = edr.ParseString("Product")
        Dim strCurrency As String = edr.ParseString("Currency")
        Dim strQuantity As String = edr.ParseString("Quantity")
        Dim strValue As String = edr.ParseString("Value")

        Dim strError As String = ""
        Dim blnStructureType As Boolean = False
        ' Exact, case-sensitive match: only the text Structure turns on the Structure Type checks
        ' further down.
        If strProductType = "Structure" Then
            blnStructureType = True
        End If
        If String.IsNullOrWhiteSpace(strSupplier) Then
            strError = AppendError(strError, "No value was provided for Supplier")
        End If
        If String.IsNullOrWhiteSpace(strProductType) Then
            strError = AppendError(strError, "No value was provided for Product Type")
        End If

        If String.IsNullOrWhiteSpace(StrItem) Then
            strError = AppendError(strError, "No value was provided for Item")
        End If

        If String.IsNullOrWhiteSpace(strCurrency) Then
            strError = AppendError(strError, "No value was provided for Currency")
        End If

        If String.IsNullOrWhiteSpace(strQuantity) Then
            strError = AppendError(strError, "No value was provided for Quantity")
        End If

        If String.IsNullOrWhiteSpace(strValue) Then
            strError = AppendError(strError, "No value was provided for Value")
        End If

        ' Blank text is skipped because it was already reported as missing, so each field gets at
        ' most one message.
        If Not String.IsNullOrWhiteSpace(strQuantity) AndAlso Not IsNumeric(strQuantity) Then
            strError = AppendError(strError, String.Format("Value {0} is not numeric for Quantity", strQuantity))
        End If

        If Not String.IsNullOrWhiteSpace(strValue) AndAlso Not IsNumeric(strValue) Then
            strError = AppendError(strError, String.Format("Value {0} is not numeric for Value", strValue))
        End If
        If blnStructureType Then
            If String.IsNullOrWhiteSpace(strStructureType) Then
                strError = AppendError(strError, "No value was provided for Structure Type")
            End If
        End If
        ' Codes are upper-cased before lookup, so the table keys must be upper case. A code not in
        ' the table returns Nothing, which converts to 0, and the zero checks further down turn
        ' that into an error.
        Dim iSupplierId As Integer = CTypeDynamic(Of Integer)(DirectCast(SupplierList, Hashtable)(strSupplier.ToUpperInvariant))
        Dim enProductType As SpecialPriceProductType
        ' ToFieldName reshapes the text before a case-insensitive parse. On failure enProductType
        ' keeps its default, but the recorded error stops it from being used. Blank text was
        ' already reported.
        If Not [Enum].TryParse(Of SpecialPriceProductType)(strProductType.ToFieldName, True, enProductType) AndAlso Not String.IsNullOrWhiteSpace(strProductType) Then
            strError = AppendError(strError, String.Format("Value {0} is not a valid value for Product Type", strProductType))
        End If
        Dim iItemId As Integer = CTypeDynamic(Of Integer)(DirectCast(ItemsList, Hashtable)(StrItem.ToUpperInvariant))
        Dim iCurrencyId As Integer = 0
        ' Currency is matched on Code ignoring case, reading the column again rather than using
        ' strCurrency. No match leaves iCurrencyId at 0, which is reported below.
        Dim objCurrency = CurrencyList.FirstOrDefault(Function(obj) obj.Code.Equals(edr.ParseString("Currency"), StringComparison.CurrentCultureIgnoreCase))
        If objCurrency IsNot Nothing Then
            iCurrencyId = objCurrency.Id
        End If

        Dim dQuantity As Decimal = 0
        ' A failed parse leaves 0. Text that does not parse is always recorded as an error, so that
        ' zero is never stored.
        If Not Decimal.TryParse(strQuantity, dQuantity) AndAlso Not String.IsNullOrWhiteSpace(strQuantity) AndAlso IsNumeric(strQuantity) Then
            strError = AppendError(strError, String.Format("Value {0} is not numeric for Quantity", strQuantity))
        End If
        Dim dPrice As Decimal = 0
        If Not Decimal.TryParse(strValue, dPrice) AndAlso Not String.IsNullOrWhiteSpace(strValue) AndAlso IsNumeric(strValue) Then
            strError = AppendError(strError, String.Format("Value {0} is not numeric for Value", strValue))
        End If

        ' Zero here means the code was not found in the lookup. Blank codes are excluded because
        ' they already have a missing-value message.
        If iSupplierId = 0 AndAlso Not String.IsNullOrWhiteSpace(strSupplier) Then
            strError = AppendError(strError, String.Format("Value {0} is not a valid value for Supplier", strSupplier))
        End If

        If iItemId = 0 AndAlso Not String.IsNullOrWhiteSpace(StrItem) Then
            strError = AppendError(strError, String.Format("Value {0} is not a valid value for {1} (product column)", StrItem, strProductType.ToFriendlyName))
        End If

        If iCurrencyId = 0 AndAlso Not String.IsNullOrWhiteSpace(strCurrency) Then
            strError = AppendError(strError, String.Format("Value {0} is not a valid value for Currency", strCurrency))
        End If
        ' A StructureTypeId of 0 from the caller is treated as an unresolved Structure Type, and
        ' this is checked only for Structure rows.
        If blnStructureType AndAlso StructureTypeId = 0 AndAlso Not String.IsNullOrWhiteSpace(strStructureType) Then
            strError = AppendError(strError, String.Format("Value {0} is not a valid value for Structure Type", strStructureType))
        End If
        ' Example: with all other columns valid, a row with a blank Supplier and Quantity abc
        ' throws "No value was provided for Supplier, Value abc is not numeric for Quantity".
        If Not String.IsNullOrWhiteSpace(strError) Then
            Throw New System.Exception(strError)
        Else
            ' AndAlso short-circuits, so without Overwrite no search is made and a new line is
            ' always added, even when an identical one exists. With Overwrite, a new line is added
            ' only when no existing line shares supplier, item, currency, product type and
            ' quantity.
            If Not (Overwrite AndAlso UpdateDuplicateLines(iSupplierId, iItemId, enProductType, iCurrencyId, dQuantity, dPrice)) Then
                ' AddNew goes through AddNewCore, so the line gets the parent special price's
                ' table type.
                Dim line As SpecialPriceDetail = AddNew()
                line.SupplierId = iSupplierId
                line.ProductType = enProductType
                ' StructureTypeId is written only when this line allows writing the property;
                ' otherwise it keeps the value it was created with.
                If line.CanWriteProperty("StructureTypeId") Then
                    line.StructureTypeId = StructureTypeId
                End If
                line.ProductId = iItemId
                line.Currency = iCurrencyId
                line.Quantity = dQuantity
                line.Value = dPrice
            End If
        End If
    End Sub

    ''' <summary>
    ''' Joins messages with a comma and space. A blank base means this is the first message, so no
    ''' separator is added; "A" followed by "B" gives "A, B".
    ''' </summary>
    Private Function AppendError(ByVal BaseError As String, ByVal AddError As String) As String
        If String.IsNullOrWhiteSpace(BaseError) Then
            Return AddError
        Else
            Return String.Format("{0}, {1}", BaseError, AddError)
        End If
    End Function

    ''' <summary>
    ''' Finds every line with the same supplier, item, currency, product type and quantity and sets
    ''' its Value to dPrice. Structure type and the current value are not part of the match. Returns
    ''' True when at least one line changed and False when nothing matched, which tells the caller
    ''' to add a new line.
    ''' </summary>
    Private Function UpdateDuplicateLines(ByVal iSupplierId As Integer, ByVal iItemId As Integer, ByVal ProductType As SpecialPriceProductType, ByVal iCurrencyId As Integer, ByVal dQuantity As Decimal, ByVal dPrice As Decimal) As Boolean
        Dim blnUpdated As Boolean = False
        ' The matches are copied to a list before any Value is set, so the query has finished
        ' before the property setters raise change notifications.
        Dim SharedLines As List(Of SpecialPriceDetail) = (From o As SpecialPriceDetail In Me Where o.SupplierId = iSupplierId AndAlso o.ProductId = iItemId AndAlso o.Currency = iCurrencyId AndAlso o.ProductType = ProductType AndAlso o.Quantity = dQuantity).ToList
        SharedLines.ForEach(Sub(line As SpecialPriceDetail)
                                line.Value = dPrice
                                blnUpdated = True
                            End Sub)
        Return blnUpdated
    End Function

#Region " Exposed Properties "


#End Region

#Region " Business Methods "

    Private Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Builds the new line for the parent special price's table type. The list's Parent must be a
    ''' SpecialPrice, or the DirectCast fails.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
        Dim item As SpecialPriceDetail = SpecialPriceDetail.GetObject(DirectCast(Parent, SpecialPrice).TableType)
        Me.Add(item)
        Return item
    End Function

    ''' <summary>
    ''' When a line's SupplierType or ProductType is edited, the line is replaced at the same index
    ''' by an object rebuilt from it. List notifications are switched off during the swap so that
    ''' RemoveAt and InsertItem raise no list events that would run this handler again, and switched
    ''' back on afterwards. Other properties and other change kinds pass through with only the base
    ''' handling.
    ''' </summary>
    Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
        MyBase.OnListChanged(e)
        If e.ListChangedType = ComponentModel.ListChangedType.ItemChanged Then
            Me.RaiseListChangedEvents = False
            ' The edited object is kept so NewObject can copy from it after it has left the list.
            Dim objNewObject As SpecialPriceDetail = Me(e.NewIndex)
            If e.PropertyDescriptor.Name = "SupplierType" Then
                ' The type passed in is the opposite of the edited value: Account gives Group and
                ' Group gives Account. Any other value leaves the line in place.
                Select Case Me(e.NewIndex).SupplierType
                    Case SpecialPriceAccountType.Account
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(objNewObject, objNewObject.TableType, SpecialPriceAccountType.Group))
                    Case SpecialPriceAccountType.Group
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(objNewObject, objNewObject.TableType, SpecialPriceAccountType.Account))
                End Select
            ElseIf e.PropertyDescriptor.Name = "ProductType" Then
                ' Product and Group are swapped the same way. The three structure kinds are
                ' rebuilt with the same kind they already have.
                Select Case Me(e.NewIndex).ProductType
                    Case SpecialPriceProductType.Product
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(objNewObject, objNewObject.TableType, SpecialPriceProductType.Group))
                    Case SpecialPriceProductType.Group
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(objNewObject, objNewObject.TableType, SpecialPriceProductType.Product))
                    Case SpecialPriceProductType.Structure
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(objNewObject, objNewObject.TableType, SpecialPriceProductType.Structure))
                    Case SpecialPriceProductType.StructuredProduct
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(objNewObject, objNewObject.TableType, SpecialPriceProductType.StructuredProduct))
                    Case SpecialPriceProductType.ProductStructure
                        Me.RemoveAt(e.NewIndex)
                        Me.InsertItem(e.NewIndex, SpecialPriceDetail.NewObject(objNewObject, objNewObject.TableType, SpecialPriceProductType.ProductStructure))
                End Select
            End If
            Me.RaiseListChangedEvents = True
        End If

    End Sub

    ''' <summary>
    ''' A parentId below 1, such as 0 for an unsaved special price, creates a list holding one
    ''' default line. Any positive Id loads the saved lines.
    ''' </summary>
    Friend Shared Function GetList(ByVal parentId As Integer, ByVal tableType As SpecialPriceTableType) As SpecialPriceDetailList
        If parentId < 1 Then
            Return DataPortal.CreateChild(Of SpecialPriceDetailList)(tableType)
        Else
            Return DataPortal.FetchChild(Of SpecialPriceDetailList)(parentId, tableType)
        End If
    End Function

    Private Overloads Sub Child_Create(ByVal tableType As SpecialPriceTableType)
        MyBase.Child_Create()
        Me.Add(SpecialPriceDetail.GetObject(tableType))
    End Sub

    ''' <summary>
    ''' Loads every detail line of the given special price, together with the codes of its supplier,
    ''' product, product structure, structured product and structure, plus the structure type's code
    ''' and Id. LEFT OUTER JOINs keep a line even when a referenced row is missing, leaving those
    ''' codes null. The structure type is reached through the structure, not through the detail
    ''' line.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal ParentId As Integer, ByVal tableType As SpecialPriceTableType)
        Using Cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
            Using Cmd As SqlClient.SqlCommand = Cm.Connection.CreateCommand()
                Cmd.CommandType = CommandType.Text
                ' The placeholders fill in fixed table and column names, and {27} is the integer
                ' ParentId, so for parent 42 the filter becomes SpecialPriceId = 42.
                Cmd.CommandText = String.Format("SELECT SPDL.*, 
                                     SUPP.{0} as SupplierCode, 
                                     P.{1} as ProductCode,
							               PS.{2} as ProductStructureCode, 
                                     SP.{3} as StructuredProductCode, 
                                     S.{4} as StructureCode,
                                     ST.{5} as StructureTypeCode,
                                     ST.{6}
	                              FROM {7} SPDL 
                                LEFT OUTER JOIN {8} SUPP 
                                  ON SPDL.{9} = SUPP.{10}
                                LEFT OUTER JOIN {11} P 
                                  ON SPDL.{12} = P.{13} 
                                LEFT OUTER JOIN {14} PS 
                                  ON SPDL.{15} = PS.{16} 
                                LEFT OUTER JOIN {17} SP 
                                  ON SPDL.{18} = SP.{19} 
                                LEFT OUTER JOIN {20} S 
                                  ON SPDL.{21} = S.{22} 
                                LEFT OUTER JOIN {23} ST
                                  ON S.{24} = ST.{25}
                               WHERE {26} = {27} ",
"Code", "Code", "Code", "Code", "Code", "Code", "StructureTypeId",
"[cr].[SpecialPriceDetail]", "[cr].[Supplier]", "SupplierId", "SupplierId",
"[ic].[Product]", "ProductId", "ProductId",
"[ic].[ProductStructure]", "ProductStructureId", "ProductStructureId",
"[ic].[StructuredProduct]", "StructuredProductId", "StructuredProductId",
"[ic].[Structure]", "StructureId", "StructureId",
"[ic].[StructureType]", "StructureTypeId", "StructureTypeId",
"SpecialPriceId", ParentId)
                ' Without the structured stock licence, lines tied to a product structure,
                ' structured product or structure are left out. ISNULL makes a null link count the
                ' same as 0.
                If Not LicenseRights.ModuleRights.HasStructuredStock Then
                    Cmd.CommandText = String.Format("{0} AND ISNULL(SPDL.{1},0) = 0 ", Cmd.CommandText, "ProductStructureId")
                    Cmd.CommandText = String.Format("{0} AND ISNULL(SPDL.{1},0) = 0 ", Cmd.CommandText, "StructuredProductId")
                    Cmd.CommandText = String.Format("{0} AND ISNULL(SPDL.{1},0) = 0 ", Cmd.CommandText, "StructureId")
                End If
                ' ORDER BY must follow every condition, so it is appended last; lines come back in
                ' ascending quantity.
                Cmd.CommandText = String.Format("{0} Order By SPDL.{1} ", Cmd.CommandText, "Quantity")

                Using Dr As New ExtendedSafeDataReader(Cmd.ExecuteReader)
                    While Dr.Read
                        ' Each row becomes one detail line for the given table type.
                        Me.Add(SpecialPriceDetail.GetObject(Dr, tableType))
                    End While
                End Using

            End Using
        End Using
    End Sub


    ''' <summary>
    ''' parameters(0) must be the parent SpecialPrice, and its Id is passed to the base update in
    ''' place of the parent object.
    ''' </summary>
    Protected Overrides Sub Child_Update(ByVal ParamArray parameters() As Object)
        MyBase.Child_Update(DirectCast(parameters(0), SpecialPrice).Id)
    End Sub

#End Region

End Class
End Namespace
