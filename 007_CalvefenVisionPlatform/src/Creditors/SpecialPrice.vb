' Holds one creditor special price header: an editable business object with a title, description,
' active flag, table type, validity date range and a detail list that is loaded lazily. Instances
' come from NewObject or a fetch by title. They are checked by a title-uniqueness rule and a
' date-order rule, then saved through one merge stored procedure that writes an application log
' entry and saves the detail children. ImportTransactionLines fills the detail list from a
' DataTable, resolving codes through upper-cased lookup tables built once per import. It removes
' each imported row from the input and marks each failed row with an Error message.
' ImportLinesLayout and ValidateDataTable describe and check the columns that import expects.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Csla
Imports Csla.Data
Imports System.Exception
Imports Calvefen.Vision.Platform.Security
Imports System.Text
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory

Namespace Creditors

    <Serializable()> _
 Public Class SpecialPrice
        Inherits CalvefenBusinessBase(Of SpecialPrice)
        Implements ILockableObject

#Region "Property Info"
        ''' <summary>
        ''' Registered property fields through which GetProperty, SetProperty and LoadProperty go,
        ''' so rule checking and dirty tracking apply to each value. Id has no setter and changes
        ''' only through LoadProperty in create, fetch and save.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _TitleProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Title)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        Private Shared ReadOnly _TableTypeProperty As PropertyInfo(Of SpecialPriceTableType) = RegisterProperty(Of SpecialPriceTableType)(Function(c) c.TableType)
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.StartDate)
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.EndDate)
        Private Shared ReadOnly _SpecialPriceDetailsProperty As PropertyInfo(Of SpecialPriceDetailList) = RegisterProperty(Of SpecialPriceDetailList)(Function(c) c.SpecialPriceDetails)

#End Region

#Region "Properties"

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        <Required()> <StringLength(50)> Public Property Title As String
            Get
                Return GetProperty(_TitleProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TitleProperty, value)
            End Set
        End Property

        <Required()> <StringLength(100)> Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Public Property IsActive As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The constructor is private, so instances come only from the data portal factory and
        ''' fetch paths.
        ''' </summary>
        Private Sub New()
            MyBase.DisableIEditableObject = True
        End Sub

        <Required()> Public Property TableType As SpecialPriceTableType
            Get
                Return GetProperty(_TableTypeProperty)
            End Get
            Set(ByVal value As SpecialPriceTableType)
                ' Every loaded detail is kept on the same table type as its header. Reading
                ' SpecialPriceDetails before the new type is set loads the stored type's lines.
                Dim details = SpecialPriceDetails
                SetProperty(_TableTypeProperty, value)
                For Each detail In details
                    detail.TableType = value
                Next
            End Set
        End Property

        <Required()> Public Property StartDate As Date?
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date?)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        <Required()> Public Property EndDate As Date?
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date?)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Public ReadOnly Property SpecialPriceDetails As SpecialPriceDetailList
            Get
                ' The detail list is loaded on first access using the Id and TableType current at
                ' that moment, and is then cached in the field manager. A new object's first read
                ' therefore asks for details of its newly assigned Id.
                If Not FieldManager.FieldExists(_SpecialPriceDetailsProperty) Then
                    LoadProperty(_SpecialPriceDetailsProperty, SpecialPriceDetailList.GetList(Id, TableType))
                End If
                Return GetProperty(_SpecialPriceDetailsProperty)
            End Get
        End Property
#End Region

#Region "Business Rules"
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Title must be unique across the SpecialPrice table, checked against the
            ' SpecialPriceId key column at priority 1, ahead of the date rule at priority 10.
            ValidationRules.AddRule(Of SpecialPrice, CommonRules.NoDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_TitleProperty, "[cr].[SpecialPrice]", "Title", "SpecialPriceId", Nothing), 1)

            ValidationRules.AddRule(Of SpecialPrice)(AddressOf ValidateDates, _EndDateProperty, 10)
            ' Changing StartDate re-runs the rules on EndDate, so the date-order check is repeated
            ' whichever end of the range is edited.
            ValidationRules.AddDependentProperty(_StartDateProperty, _EndDateProperty)
        End Sub

        Private Shared Function ValidateDates(target As Object, e As Csla.Validation.RuleArgs) As Boolean
            Dim price = TryCast(target, SpecialPrice)
            If price Is Nothing Then
                Return False
            End If

            Dim endValue As Date? = price.EndDate
            Dim startValue As Date? = price.StartDate
            ' The lifted comparison on nullable dates yields Nothing when either side is Nothing,
            ' and If treats that as false. A missing date passes this rule and is left to
            ' Required. With start 10 March and end 9 March the rule fails; with end 10 March it
            ' passes.
            If endValue < startValue Then
                e.Description = "End date must be later or equal to start date"
                Return False
            End If
            Return True
        End Function

#End Region

#Region "Public Methods"

        Public Function GetExportData() As DataTable
            ' Runs the export procedure for this header's Id and copies every result row into a
            ' new DataTable before the reader and connection are disposed.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[ExportSpecialPrice]"
                    cmd.Parameters.AddWithValue("@SpecialPriceId", Id)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        Dim dt As New DataTable
                        dt.Load(dr)
                        Return dt
                    End Using
                End Using
            End Using
        End Function

        Public Function ImportTransactionLines(Lines As DataTable, Overwrite As Boolean) As Boolean
            ' Runs before any lookup is built, so a file missing required columns fails without
            ' touching the details. It also renames an Item column to Product, and that rename
            ' stays even when the check then throws.
            ValidateDataTable(Lines)
            ' Each lookup maps an upper-cased code to an Id, so codes in the file match regardless
            ' of case. Hashtable.Add throws when two entries share the same upper-cased code,
            ' which stops the import before any row is read.
            Dim dictSupplier = New Hashtable()
            Dim dictProduct = New Hashtable()
            Dim dictProductStructure = New Hashtable()
            Dim dictStructure = New Hashtable()
            Dim dictStructuredProduct = New Hashtable()
            Dim dictStructureType = New Hashtable

            Dim currencylist As CurrencyLookupInfoList = CurrencyLookupInfoList.GetList
            Dim prodstructurelist As StructureLookupInfoList = StructureLookupInfoList.GetList

            Dim sl = SupplierLookupInfoList.GetList
            sl.ToList.ForEach(Sub(obj) dictSupplier.Add(obj.Code.ToUpperInvariant, obj.Id))

            Dim prodstructuretypelist = StructureTypeInfoList.GetList
            prodstructuretypelist.ToList.ForEach(Sub(obj) dictStructureType.Add(obj.Code.ToUpperInvariant, obj.Id))

            Dim pl = ProductLookupInfoList.GetList
            pl.ToList.ForEach(Sub(obj) dictProduct.Add(obj.Code.ToUpperInvariant, obj.Id))
            Dim psl = ProductStructureLookupInfoList.GetList
            psl.ToList.ForEach(Sub(obj) dictProductStructure.Add(obj.Code.ToUpperInvariant, obj.Id))

            Dim spl = StructuredProductLookupInfoList.GetList
            spl.ToList.ForEach(Sub(obj) dictStructuredProduct.Add(obj.Code.ToUpperInvariant, obj.Id))

            ' lineIndex points at the current row's position in Lines. It advances only on
            ' failure, because a successful row is removed and the next row slides into the same
            ' position.
            Dim lineIndex As Integer = 0
            ' The Error column is added to the caller's table so that rows which fail keep their
            ' message in place for the caller to show or re-import.
            Dim errorColumn As New DataColumn("Error", GetType(String))
            Lines.Columns.Add(errorColumn)

            Try
                ' List change events are suppressed during the bulk import and restored in
                ' Finally, even when an exception escapes the loop.
                SpecialPriceDetails.RaiseListChangedEvents = False

                Using dr As New ExtendedSafeDataReader(Lines.CreateDataReader)
                    While dr.Read
                        Try
                            Dim dictProductType As Object = Nothing
                            Dim productTypeError As String = ""
                            Dim structuretypeid As Integer = 0
                            Dim tmpPricingMethod As SpecialPriceProductType = SpecialPriceProductType.Product
                            Dim tmpPricingMethodString As String = dr.ParseString("ProductType")

                            ' An empty ProductType and an unparsable one both become a row error.
                            ' Parsing ignores case and runs on the ToFieldName form of the text.
                            If String.IsNullOrWhiteSpace(tmpPricingMethodString) Then
                                productTypeError = "No value was provided for Product Type"
                            Else
                                Try
                                    tmpPricingMethod = [Enum].Parse(GetType(SpecialPriceProductType), dr.ParseString("ProductType").ToFieldName(), True)
                                Catch ex As System.Exception
                                    productTypeError = String.Format("Value {0} is not a valid value for Product Type", tmpPricingMethodString)
                                End Try
                            End If

                            If Not String.IsNullOrWhiteSpace(productTypeError) Then
                                Throw New System.Exception(productTypeError)
                            End If

                            ' The product type selects which code lookup ImportTransactionLine
                            ' uses to resolve the Product column. Only Structure rows also read
                            ' StructureType.
                            Select Case tmpPricingMethod
                                Case SpecialPriceProductType.Product
                                    dictProductType = dictProduct
                                Case SpecialPriceProductType.ProductStructure
                                    dictProductType = dictProductStructure
                                Case SpecialPriceProductType.Structure
                                    Dim strucuTypeString = dr.ParseString("StructureType")
                                    ' The structure lookup is rebuilt for each Structure row,
                                    ' holding only the structures of that row's structure type. An
                                    ' unknown type code makes the Hashtable indexer return
                                    ' Nothing, which converts to 0, so the lookup then holds only
                                    ' structures whose type Id is 0.
                                    dictStructure.Clear()
                                    structuretypeid = CTypeDynamic(Of Integer)(dictStructureType.Item(strucuTypeString.ToUpperInvariant))
                                    Dim productstructurelistbytype = prodstructurelist.Where(Function(obj) obj.StructureTypeId = structuretypeid).ToList
                                    productstructurelistbytype.ForEach(Sub(obj) dictStructure.Add(obj.Code.ToUpperInvariant, obj.Id))

                                    dictProductType = dictStructure
                                Case SpecialPriceProductType.StructuredProduct
                                    dictProductType = dictStructuredProduct
                            End Select
                            SpecialPriceDetails.ImportTransactionLine(dr, Overwrite, dictSupplier, dictProductType, currencylist, structuretypeid)
                            ' Worked case: with rows A, B and C where B fails, A is imported and
                            ' removed and B moves to index 0. B then gets its error at index 0 and
                            ' lineIndex becomes 1. C, now at index 1, is imported and removed,
                            ' leaving only B in Lines.
                            Lines.Rows.RemoveAt(lineIndex)
                        Catch ex As System.Exception
                            Lines.Rows(lineIndex).Item(errorColumn) = String.Format("{0}", ex.Message)
                            lineIndex = lineIndex + 1
                        End Try
                    End While
                End Using
            Finally
                SpecialPriceDetails.RaiseListChangedEvents = True
                ' Re-runs the rules tied to the detail list once the list is fully populated, so
                ' its validity reflects all imported lines.
                CheckRules(_SpecialPriceDetailsProperty)
                dictProduct = Nothing
                dictProductStructure = Nothing
                dictStructuredProduct = Nothing
                GC.Collect()
            End Try

            ' ApplyEdit is reached only when nothing escaped the loop. The method therefore
            ' returns True whenever it returns at all; failures are reported per row in Lines, not
            ' through the result.
            ApplyEdit()
            Return True
        End Function

        ''' <summary>
        ''' Collects the names of every missing required column into one comma-separated list and
        ''' throws once. For example, when Currency and Value are absent, the message ends with
        ''' Currency,Value after the trailing comma is cut. StructureType is not required here.
        ''' </summary>
        Private Sub ValidateDataTable(ByVal lines As DataTable)
            Dim cols As DataColumnCollection = lines.Columns
            Dim invalidCols As String = ""
            If Not cols.Contains("Supplier") Then
                invalidCols = String.Format("{0}{1},", invalidCols, "Supplier")
            End If

            If Not cols.Contains("ProductType") Then
                invalidCols = String.Format("{0}{1},", invalidCols, "ProductType")
            End If

            ' An Item column is accepted as an alias for Product. If both columns exist, the
            ' rename raises a duplicate column name error from DataColumnCollection.
            If cols.Contains("Item") Then
                cols("Item").ColumnName = "Product"
            End If

            If Not cols.Contains("Product") Then
                invalidCols = String.Format("{0}{1},", invalidCols, "Product")
            End If

            If Not cols.Contains("Currency") Then
                invalidCols = String.Format("{0}{1},", invalidCols, "Currency")
            End If

            If Not cols.Contains("Quantity") Then
                invalidCols = String.Format("{0}{1},", invalidCols, "Quantity")
            End If

            If Not cols.Contains("Value") Then
                invalidCols = String.Format("{0}{1},", invalidCols, "Value")
            End If

            If Not String.IsNullOrWhiteSpace(invalidCols) Then
                Throw New System.Exception(String.Format("Error in import file. The following column(s) could not be found : {0}", invalidCols.Substring(0, invalidCols.Length - 1)))
            End If
        End Sub

        ''' <summary>
        ''' Returns an empty template holding every column ValidateDataTable requires, plus the
        ''' optional StructureType that is read for Structure rows. Quantity and Value are typed as
        ''' Decimal.
        ''' </summary>
        Public Function ImportLinesLayout() As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("Supplier", GetType(String))
            dt.Columns.Add("ProductType", GetType(String))
            dt.Columns.Add("StructureType", GetType(String))
            dt.Columns.Add("Product", GetType(String))
            dt.Columns.Add("Currency", GetType(String))
            dt.Columns.Add("Quantity", GetType(Decimal))
            dt.Columns.Add("Value", GetType(Decimal))
            Return dt
        End Function

        Public Sub ClearInvalidLines()
            ' ToList takes a snapshot of the invalid lines first, so removing them does not alter
            ' the sequence being enumerated.
            SpecialPriceDetails.Where(Function(obj) Not obj.IsValid).ToList.ForEach(Sub(obj) SpecialPriceDetails.Remove(obj))
        End Sub

#End Region

#Region "Factory Methods"

        Public Shared Function NewObject() As SpecialPrice
            Return DataPortal.Create(Of SpecialPrice)
        End Function

        Public Overloads Shared Function GetObject(ByVal title As String) As SpecialPrice
            ' Resolves the title to its Id with a parameterised scalar query, then loads through
            ' the Id overload. A title with no matching row raises DoesNotExistException instead
            ' of returning Nothing.
            Dim specialPriceId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Title", "SpecialPriceId", "[cr].[SpecialPrice]", "Title"), "@Title", title)
            If specialPriceId IsNot Nothing Then
                Return GetObject(specialPriceId.Value)
            Else
                Throw New DoesNotExistException(GetType(SpecialPrice))
            End If
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' RunLocal makes creation run where it is called, without a data portal round trip. The Id
        ''' comes from GetNextId, and the new header defaults to active, the Price table type and a
        ''' start date of today.
        ''' </summary>
        <RunLocal()>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_IsActiveProperty, True)
            LoadProperty(_TableTypeProperty, SpecialPriceTableType.Price)
            LoadProperty(_StartDateProperty, Today)
            LoadProperty(_EndDateProperty, New Date(2099, 1, 31))
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads the header columns only. Details are fetched later by the SpecialPriceDetails
        ''' getter, and SpecialPriceTypeId is converted into the TableType enumeration.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of SpecialPrice, Integer))
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SpecialPriceId", "[cr].[SpecialPrice]", "SpecialPriceId")
                    cmd.Parameters.AddWithValue("@SpecialPriceId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' A missing row raises DoesNotExistException, so a fetched object always
                        ' carries a stored Id.
                        If Not dr.Read Then
                            Throw New DoesNotExistException(GetType(SpecialPrice))
                        End If

                        With dr
                            Me.LoadProperty(_IdProperty, .GetInteger("SpecialPriceId"))
                            Me.LoadProperty(_TitleProperty, .GetString("Title"))
                            Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                            Me.LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                            Me.LoadPropertyConvert(Of SpecialPriceTableType, Integer)(_TableTypeProperty, .GetInteger("SpecialPriceTypeId"))
                            Me.LoadProperty(_StartDateProperty, DirectCast(.GetValue("StartDate"), Date?))
                            Me.LoadProperty(_EndDateProperty, DirectCast(.GetValue("EndDate"), Date?))

                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate, since the merge procedure handles both cases.
        ''' Each runs in a TransactionScope with a 600 second timeout, so the header and its
        ''' children commit together or not at all.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope, 300)>
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of SpecialPrice, Integer))
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                'log to audit trail before deleting!
                ApplicationLog.WriteEntry(Convert.ToInt32(criteria.Value), Me.GetType(), "CreditorSpecialPrice", ApplicationLogAction.Delete)

                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deleteSpecialPrice]"
                    ' Deletion is delegated entirely to the stored procedure, keyed only by the
                    ' criteria Id; no loaded object state is used.
                    cmd.Parameters.AddWithValue("@SpecialPriceId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate()
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[mergeSpecialPrice]"
                    ' The Id and LastModifiedOn parameters are input-output: the merge procedure
                    ' returns the stored Id, which is new for an insert, and the server's
                    ' modification timestamp. Both are read back after execution.
                    Dim pId = cmd.Parameters.AddWithValue("@SpecialPriceId", Id)
                    pId.Direction = ParameterDirection.InputOutput
                    Dim pLastModifiedOn = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    pLastModifiedOn.Direction = ParameterDirection.InputOutput
                    With cmd.Parameters
                        .AddWithValue("@Title", Title)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@IsActive", IsActive)
                        .AddWithValue("@SpecialPriceTypeId", TableType)

                        ' ReadProperty reads the raw field without authorization checks. A Nothing
                        ' date is sent as DBNull, because AddWithValue cannot infer a type from
                        ' Nothing.
                        If ReadProperty(_StartDateProperty) IsNot Nothing Then
                            .AddWithValue("@StartDate", ReadProperty(_StartDateProperty))
                        Else
                            .AddWithValue("@StartDate", DBNull.Value)
                        End If

                        If ReadProperty(_EndDateProperty) IsNot Nothing Then
                            .AddWithValue("@EndDate", ReadProperty(_EndDateProperty))
                        Else
                            .AddWithValue("@EndDate", DBNull.Value)
                        End If

                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With
                    cmd.ExecuteNonQuery()

                    LoadProperty(_IdProperty, DirectCast(pId.Value, Integer))
                    _LastModifiedDateTime = DirectCast(pLastModifiedOn.Value, Date)
                    _LastModifiedBy = Principal.CurrentPrincipal().UserName

                    ' IsNew is still true here during an insert, so a newly saved header takes its
                    ' creation audit fields from this save's modification values, and the log
                    ' entry is written as Create instead of Update.
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                    ApplicationLog.WriteEntry(Convert.ToInt32(pId.Value), Me.GetType(), "CreditorSpecialPrice", If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                End Using
            End Using
            ' Children are saved after the header, so they can use the Id the merge returned. This
            ' still happens inside the same transaction scope.
            FieldManager.UpdateChildren(Me)
        End Sub

#End Region

        ''' <summary>
        ''' The explicit ILockableObject members expose the header's own Description and Id to
        ''' locking code.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
            Get
                Return Me.Description
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property
    End Class

End Namespace
