' Models a debtor special-price table as a CSLA editable object: header fields (title,
' description, active flag, table type, date range) plus a lazily loaded child list of price
' lines. Factory methods go through the data portal into the create and fetch handlers, and saving
' routes both insert and update through one merge procedure that writes the header, an audit entry
' and then the child lines in a single transaction. Bulk import first checks the caller's
' DataTable for required columns and builds code-to-id lookup tables. It then resolves each row's
' account and product kinds and passes the row to the child list, removing rows that succeed and
' leaving failed rows annotated in an added Error column.
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors

    ''' <summary>
    ''' Serializable so the data portal can move the object between tiers; ILockableObject is
    ''' implemented explicitly at the end of the class by forwarding to Id and Description.
    ''' </summary>
    <Serializable()> _
    Public Class SpecialPrice
        Inherits CalvefenBusinessBase(Of SpecialPrice)
        Implements ILockableObject 'Specified because of ID/Description properties

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Read-only to callers; the value is set only by LoadProperty in create, fetch and after
        ''' the merge procedure returns the stored id.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return Me.GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Besides being required and at most 50 characters, Title must be unique in the table (see
        ''' the duplicate rule in AddBusinessRules); GetObject also looks records up by this value.
        ''' </summary>
        <Required()> _
        <StringLength(50)> _
        Public Property Title() As String
            Get
                Return Me.GetProperty(_TitleProperty)
            End Get
            Set(ByVal value As String)
                Me.SetProperty(_TitleProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _TitleProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Title)

        <Required()> _
        <StringLength(100)> _
        Public Property Description() As String
            Get
                Return Me.GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                Me.SetProperty(_DescriptionProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        Public Property IsActive() As Boolean
            Get
                Return Me.GetProperty(_IsActiveProperty)
            End Get
            Set(ByVal Value As Boolean)
                Me.SetProperty(_IsActiveProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)

        <Required()> _
        Public Property TableType() As SpecialPriceTableType
            Get
                Return Me.GetProperty(_TableTypeProperty)
            End Get
            Set(ByVal Value As SpecialPriceTableType)
                ' The detail list is read before the new type is stored, so a first access
                ' lazy-loads lines with the type still in place; every loaded line is then
                ' retagged with the new value, keeping header and lines consistent.
                Dim details = SpecialPriceDetails
                Me.SetProperty(_TableTypeProperty, Value)
                For Each line In details
                    line.TableType = Value
                Next
            End Set
        End Property
        Private Shared ReadOnly _TableTypeProperty As PropertyInfo(Of SpecialPriceTableType) = RegisterProperty(Of SpecialPriceTableType)(Function(c) c.TableType)

        ''' <summary>
        ''' Declared nullable although required; DoInsertUpdate sends DBNull when no value is
        ''' present.
        ''' </summary>
        <Required()> _
        Public Property StartDate() As Date?
            Get
                Return Me.GetProperty(_StartDateProperty)
            End Get
            Set(ByVal Value As Date?)
                Me.SetProperty(_StartDateProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.StartDate)

        <Required()> _
        Public Property EndDate() As Date?
            Get
                Return Me.GetProperty(_EndDateProperty)
            End Get
            Set(ByVal Value As Date?)
                Me.SetProperty(_EndDateProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.EndDate)

        Public ReadOnly Property SpecialPriceDetails() As SpecialPriceDetailList
            Get
                ' Lazy load on first access using the current Id and TableType; later reads return
                ' the cached list, so changing TableType afterwards does not reload it.
                If Not FieldManager.FieldExists(_SpecialPriceDetailsProperty) Then
                    LoadProperty(_SpecialPriceDetailsProperty, SpecialPriceDetailList.GetList(Me.Id, TableType))
                End If
                Return Me.GetProperty(_SpecialPriceDetailsProperty)
            End Get
        End Property
        Private Shared ReadOnly _SpecialPriceDetailsProperty As PropertyInfo(Of SpecialPriceDetailList) = RegisterProperty(Of SpecialPriceDetailList)(Function(c) c.SpecialPriceDetails)

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Checks Title against the Title column of [dr].[SpecialPrice], with SpecialPriceId
            ' given as the key column; the final argument here (1) and on the date rule (10) is
            ' the rule priority.
            ValidationRules.AddRule(Of SpecialPrice, CommonRules.NoDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicatesAllowed, _
                                        New CommonRules.NoDuplicatesAllowedArgs(_TitleProperty, "[dr].[SpecialPrice]", "Title", "SpecialPriceId", Nothing), 1)

            ' The date check is attached to EndDate, so its broken-rule message is reported
            ' against that property.
            ValidationRules.AddRule(Of SpecialPrice)(AddressOf ValidateDates, _EndDateProperty, 10)

        End Sub

        ''' <summary>
        ''' Returns False to break the rule, after setting the description shown to the user.
        ''' </summary>
        Private Shared Function ValidateDates(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean

            Dim specialPrice = TryCast(target, SpecialPrice)
            If Not specialPrice Is Nothing Then
                ' Comparing nullable dates in VB yields Nothing when either side is empty, which
                ' the If treats as False, so missing dates pass here and are left to the Required
                ' rules; an end one day before the start fails, equal days pass.
                If specialPrice.EndDate < specialPrice.StartDate Then
                    e.Description = "End date must be later or equal to start date"
                    Return False
                End If
                Return True
            End If

            ' Reached only when the target is not a SpecialPrice, which counts as a broken rule.
            Return False

        End Function

#End Region

#Region " Data Access SProc Accessors "

        ''' <summary>
        ''' Runs the export procedure for this record's Id and loads every returned row into a new
        ''' DataTable; the reader, command and connection are disposed by the Using blocks before
        ''' the caller gets the table.
        ''' </summary>
        Public Function GetExportData() As DataTable

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.CommandText = "[dr].[ExportSpecialPrice]"
                    cmd.Parameters.AddWithValue("@SpecialPriceId", Id)

                    Using reader = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        Dim data As New DataTable
                        data.Load(reader)
                        Return data
                    End Using
                End Using
            End Using

        End Function

#End Region

#Region " Business Logic "

        Public Sub ClearInvalidLines()

            ' ToList copies the invalid lines first, so removing them does not modify the list
            ' while it is being enumerated.
            SpecialPriceDetails.Where(Function(obj) Not obj.IsValid) _
                                        .ToList.ForEach(Sub(obj)
                                                            SpecialPriceDetails.Remove(obj)
                                                        End Sub)

        End Sub

        ''' <summary>
        ''' Always returns True when it returns; a missing column throws from ValidateDataTable
        ''' before any lookups are loaded, while per-row problems are written into the Error column
        ''' instead of thrown.
        ''' </summary>
        Public Function ImportTransactionLines(ByVal Lines As DataTable, ByVal Overwrite As Boolean) As Boolean

            ValidateDataTable(Lines)

            'Load data for constuctor
            Dim structures = StructureLookupInfoList.GetList
            ' Each lookup maps an upper-cased code to an id; Hashtable.Add throws on a repeated
            ' key, so two codes that differ only by case, or a real code of "0" where "0" is
            ' pre-added, abort the whole import before any row is read.
            Dim accountIds As New Hashtable
            Dim accountGroupIds As New Hashtable
            Dim productIds As New Hashtable
            Dim productStructureIds As New Hashtable
            Dim productStructureDetailIds As New Hashtable
            Dim structuredProductIds As New Hashtable
            Dim structureTypeIds As New Hashtable
            ' Currencies are passed through as the lookup list itself rather than a code table.
            Dim currencyIds = CurrencyLookupInfoList.GetList
            Dim productGroupIds As New Hashtable
            Dim sortCodeIds As New Hashtable

            'Add empty IDs
            accountIds.Add("0", -1)
            ' The "0" to -1 entry lets a row use 0 as an empty code for accounts, account groups,
            ' products, product groups and sort codes; structures, structure types and structured
            ' products have no such entry.
            CustomerLookupInfoList.GetList.ToList.ForEach(Sub(obj) accountIds.Add(obj.Code.ToUpperInvariant, obj.Id))
            accountGroupIds.Add("0", -1)
            CustomerGroupLookupInfoList.GetList.ToList.ForEach(Sub(obj) accountGroupIds.Add(obj.Code.ToUpperInvariant, obj.Id))
            productIds.Add("0", -1)
            ProductLookupInfoList.GetList.ToList.ForEach(Sub(obj) productIds.Add(obj.Code.ToUpperInvariant, obj.Id))
            ProductStructureLookupInfoList.GetList.ToList.ForEach(Sub(obj) productStructureIds.Add(obj.Code.ToUpperInvariant, obj.Id))
            StructureTypeInfoList.GetList.ToList.ForEach(Sub(obj) structureTypeIds.Add(obj.Code.ToUpperInvariant, obj.Id))
            StructuredProductLookupInfoList.GetList.ToList.ForEach(Sub(obj) structuredProductIds.Add(obj.Code.ToUpperInvariant, obj.Id))
            productGroupIds.Add("0", -1)
            ProductGroupLookupInfoList.GetList.ToList.ForEach(Sub(obj) productGroupIds.Add(obj.Code.ToUpperInvariant, obj.Id))
            sortCodeIds.Add("0", -1)
            SortCodeLookupInfoList.GetList.ToList.ForEach(Sub(obj) sortCodeIds.Add(obj.Code.ToUpperInvariant, obj.Id))

            'Iterate through list, adding each row
            Dim lineIndex = 0
            ' Added to the caller's table; the Add throws if the table already has a column named
            ' Error.
            Dim errorColumn As New DataColumn("Error", GetType(String))
            Lines.Columns.Add(errorColumn)
            Try
                ' Change notifications are suspended while lines are added in bulk; the Finally
                ' block restores them and re-runs the list's rules even if the loop fails.
                SpecialPriceDetails.RaiseListChangedEvents = False
                ' lineIndex tracks the current row's position in Lines: a successful row is
                ' removed, so the next row slides into the same index, while a failed row stays
                ' and the index moves on. For rows A, B, C where only B fails: A is removed (index
                ' 0), B gets its message at index 0 (index becomes 1), C is removed at index 1,
                ' leaving only B.
                Using reader As New ExtendedSafeDataReader(Lines.CreateDataReader)
                    While reader.Read
                        Try
                            Dim accountLookup As Object = Nothing
                            Dim productLookup As Object = Nothing
                            Dim structureTypeId As Integer = 0
                            Dim errorMessage = ""

                            'Find account type. 
                            Dim accountType = SpecialPriceAccountType.Account
                            Dim productType = SpecialPriceProductType.Product
                            Dim accountTypeString = reader.ParseString("AccountType")
                            Dim productTypeString = reader.ParseString("ProductType")
                            If String.IsNullOrWhiteSpace(accountTypeString) Then
                                errorMessage = "No value was provided for Account Type"
                            Else
                                Try
                                    ' Enum.Parse is case-insensitive here and throws on an unknown
                                    ' name, which is turned into a readable message for this row.
                                    accountType = CInt([Enum].Parse(GetType(SpecialPriceAccountType), reader.ParseString("AccountType").ToFieldName, True)) 'We're using the direct enums now
                                Catch ex As System.Exception
                                    errorMessage = String.Format("Value {0} is not a valid value for Account Type", accountTypeString)
                                End Try
                            End If

                            'Find Product Type
                            If String.IsNullOrWhiteSpace(productTypeString) Then
                                ' Both type columns are checked before throwing, so one row can
                                ' report both problems joined by AppendError.
                                errorMessage = AppendError(errorMessage, "No value was provided for Product Type")
                            Else
                                Try
                                    productType = [Enum].Parse(GetType(SpecialPriceProductType), reader.ParseString("ProductType").ToFieldName, True)
                                Catch ex As System.Exception
                                    errorMessage = AppendError(errorMessage, String.Format("Value {0} is not a valid value for Product Type", productTypeString))
                                End Try
                            End If

                            'Check for error before proceeding
                            If Not String.IsNullOrWhiteSpace(errorMessage) Then
                                ' Caught by the row handler below, which writes the message into
                                ' the row's Error column and keeps the row.
                                Throw New System.Exception(errorMessage)
                            End If

                            'Load account info object
                            Select Case accountType
                                Case SpecialPriceAccountType.Account
                                    accountLookup = accountIds
                                Case SpecialPriceAccountType.Group
                                    accountLookup = accountGroupIds
                                Case SpecialPriceAccountType.SortCode
                                    accountLookup = sortCodeIds
                            End Select
                            'Load product info object
                            Select Case productType
                                Case SpecialPriceProductType.Product
                                    productLookup = productIds
                                Case SpecialPriceProductType.ProductStructure
                                    productLookup = productStructureIds
                                Case SpecialPriceProductType.Structure
                                    ' StructureType is read only for Structure rows and is not
                                    ' among the columns ValidateDataTable requires.
                                    Dim structureType = reader.ParseString("StructureType")
                                    ' The detail table is rebuilt for every Structure row so it
                                    ' holds only codes of that row's structure type; a repeated
                                    ' code within one type makes Add throw and fails just this
                                    ' row.
                                    productStructureDetailIds.Clear()
                                    structureTypeId = CTypeDynamic(Of Integer)(structureTypeIds(structureType.ToUpperInvariant))
                                    structures.Where(Function(obj) obj.StructureTypeId = structureTypeId).ToList.ForEach( _
                                        Sub(obj)
                                            productStructureDetailIds.Add(obj.Code.ToUpperInvariant, obj.Id)
                                        End Sub)
                                    productLookup = productStructureDetailIds
                                Case SpecialPriceProductType.StructuredProduct
                                    productLookup = structuredProductIds
                                Case SpecialPriceProductType.Group
                                    productLookup = productGroupIds
                                Case SpecialPriceProductType.SortCode
                                    productLookup = sortCodeIds
                            End Select

                            ' structureTypeId stays 0 unless the row is of Structure kind.
                            SpecialPriceDetails.ImportTransactionLine(reader, Overwrite, accountLookup, productLookup, currencyIds, structureTypeId)
                            ' The row is removed only after the line was imported, so Lines ends
                            ' up holding just the rejected rows.
                            Lines.Rows.RemoveAt(lineIndex)
                        Catch ex As System.Exception
                            ' Rows that failed keep their original values and gain the exception
                            ' message, letting the caller return them as an error report.
                            Lines.Rows(lineIndex).Item(errorColumn) = String.Format("{0}", ex.Message)
                            lineIndex += 1
                        End Try
                    End While
                End Using
            Finally
                SpecialPriceDetails.RaiseListChangedEvents = True
                ' Re-validates the detail list once, after all lines are in, instead of after each
                ' added line.
                CheckRules(_SpecialPriceDetailsProperty)
                ' The lookup references are dropped and a collection is requested explicitly once
                ' the import has finished with them.
                productIds = Nothing
                productStructureIds = Nothing
                productGroupIds = Nothing
                sortCodeIds = Nothing
                structuredProductIds = Nothing
                GC.Collect()
            End Try
            ' Reached only when the loop completes; row-level errors do not stop the edit from
            ' being applied.
            ApplyEdit()
            Return True

        End Function

        ''' <summary>
        ''' Joins messages with a comma: "" and "X" give "X"; "A" and "B" give "A, B".
        ''' </summary>
        Private Function AppendError(ByVal BaseError As String, ByVal AddError As String) As String

            If String.IsNullOrWhiteSpace(BaseError) Then
                Return AddError
            End If
            Return String.Format("{0}, {1}", BaseError, AddError)

        End Function

        ''' <summary>
        ''' Collects every missing column before failing so one message names them all.
        ''' </summary>
        Private Sub ValidateDataTable(ByVal lines As DataTable)

            'Check for valid columns
            Dim columns = lines.Columns
            Dim missingColumns = ""
            If Not columns.Contains("AccountType") Then
                missingColumns = String.Format("{0}{1},", missingColumns, "AccountType")
            End If
            If Not columns.Contains("Customer") Then
                missingColumns = String.Format("{0}{1},", missingColumns, "Customer")
            End If
            If Not columns.Contains("ProductType") Then
                missingColumns = String.Format("{0}{1},", missingColumns, "ProductType")
            End If
            ' A column named Item is renamed to Product in the caller's table and then counts as
            ' present; if both Item and Product exist, the rename throws because column names must
            ' be unique.
            If columns.Contains("Item") Then
                columns("Item").ColumnName = "Product"
            End If
            If Not columns.Contains("Product") Then
                missingColumns = String.Format("{0}{1},", missingColumns, "Product")
            End If
            If Not columns.Contains("Currency") Then
                missingColumns = String.Format("{0}{1},", missingColumns, "Currency")
            End If
            If Not columns.Contains("Quantity") Then
                missingColumns = String.Format("{0}{1},", missingColumns, "Quantity")
            End If
            If Not columns.Contains("Value") Then
                missingColumns = String.Format("{0}{1},", missingColumns, "Value")
            End If
            If Not String.IsNullOrWhiteSpace(missingColumns) Then
                ' Each name is appended with a trailing comma, which Substring trims: missing
                ' Currency and Value gives "Currency,Value,", reported as "Currency,Value".
                Throw New System.Exception(String.Format("Error in import file. The following column(s) could not be found : {0}", missingColumns.Substring(0, missingColumns.Length - 1)))
            End If

        End Sub

        ''' <summary>
        ''' Returns an empty table with the columns the import reads, including the optional
        ''' StructureType, as a template for callers to fill.
        ''' </summary>
        Public Function ImportLinesLayout() As DataTable

            Dim result As New DataTable
            result.Columns.Add("AccountType", GetType(String))
            result.Columns.Add("Customer", GetType(String))
            result.Columns.Add("ProductType", GetType(String))
            result.Columns.Add("StructureType", GetType(String))
            result.Columns.Add("Product", GetType(String))
            result.Columns.Add("Currency", GetType(String))
            result.Columns.Add("Quantity", GetType(Decimal))
            result.Columns.Add("Value", GetType(Decimal))

            Return result

        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Turns off CSLA's IEditableObject handling so data binding does not begin or cancel
            ' edits on this object by itself; the private constructor leaves the factory methods
            ' as the way to get an instance.
            MyBase.DisableIEditableObject = True
        End Sub

        Public Shared Function NewObject() As SpecialPrice
            Return Csla.DataPortal.Create(Of SpecialPrice)()
        End Function

        Public Shared Function GetObject(ByVal title As String) As SpecialPrice

            ' Table and column names are formatted into the SQL text, while the title itself is
            ' sent as a parameter.
            Dim id = ScalarCommand.Execute(Of Integer?)( _
                            String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Title", "SpecialPriceId", "[dr].[SpecialPrice]", "Title"), _
                            "@Title", title)
            ' When the query gives no id, the lookup fails with DoesNotExistException instead of
            ' returning Nothing.
            If id.HasValue Then
                Return CalvefenGeneralBusinessBase(Of SpecialPrice).GetObject(id.Value)
            Else
                Throw New DoesNotExistException(GetType(SpecialPrice))
            End If

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' RunLocal makes creation run on the calling side without a server round trip; the
        ''' defaults give an active discount table valid from today to a fixed far-future end date.
        ''' </summary>
        <RunLocal()> _
        Private Shadows Sub DataPortal_Create()

            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_IsActiveProperty, True)
            LoadProperty(_TableTypeProperty, SpecialPriceTableType.Discount)
            LoadProperty(_StartDateProperty, Today)
            LoadProperty(_EndDateProperty, New Date(2099, 12, 31))

            MyBase.DataPortal_Create()

        End Sub

        ''' <summary>
        ''' Loads one header row by id; child lines are not read here but on first access to
        ''' SpecialPriceDetails.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SpecialPrice, Integer))

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = _
                        String.Format("SELECT * FROM {0} WHERE {1} = @SpecialPriceId", "[dr].[SpecialPrice]", "SpecialPriceId")
                    cmd.Parameters.AddWithValue("@SpecialPriceId", criteria.Value)

                    Using reader = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

                        'No Results? Raise EXCEPTION
                        If Not reader.Read Then
                            ' A missing id raises DoesNotExistException rather than returning an
                            ' empty object.
                            Throw New DoesNotExistException(GetType(SpecialPrice))
                        End If

                        'Rows exist so populate the object
                        With reader

                            LoadProperty(_IdProperty, .GetInteger("SpecialPriceId"))
                            LoadProperty(_TitleProperty, .GetString("Title"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                            ' The table type is stored as an integer id and converted to the enum
                            ' on load.
                            LoadPropertyConvert(Of SpecialPriceTableType, Integer)(_TableTypeProperty, .GetInteger("SpecialPriceTypeId"))
                            LoadProperty(_StartDateProperty, CType(.GetValue("StartDate"), Date?))
                            LoadProperty(_EndDateProperty, CType(.GetValue("EndDate"), Date?))

                            'System fields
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
        ''' Insert and update share one merge procedure, and the transaction scope covers the header
        ''' write, the audit entry and the child updates.
        ''' </summary>
        <Transactional(Csla.TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(Csla.TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(Csla.TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of SpecialPrice, Integer))

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                'Write deleted entry to Application Audit log
                ApplicationLog.WriteEntry(Convert.ToInt32(criteria.Value), Me.GetType, "DebtorSpecialPrice", ApplicationLogAction.Delete)

                Using cmd = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[deleteSpecialPrice]"

                    cmd.Parameters.AddWithValue("@SpecialPriceId", criteria.Value)

                    cmd.ExecuteNonQuery()

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' The data portal marks the object old only after this returns, so IsNew is still True
        ''' here for an insert and picks both the creation fields and the Create audit action.
        ''' </summary>
        Private Sub DoInsertUpdate()

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[mergeSpecialPrice]"

                    ' Id and LastModifiedOn are input-output parameters: the procedure returns the
                    ' stored id and timestamp, and those values replace the ones sent.
                    Dim recordId = cmd.Parameters.AddWithValue("@SpecialPriceId", Me.Id)
                    recordId.Direction = ParameterDirection.InputOutput
                    Dim recordTimestamp = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    recordTimestamp.Direction = ParameterDirection.InputOutput

                    With cmd.Parameters
                        .AddWithValue("@Title", Title)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@IsActive", IsActive)
                        .AddWithValue("@SpecialPriceTypeId", TableType)
                        ' ReadProperty reads the raw value without authorization checks; an empty
                        ' date is sent as DBNull because a Nothing parameter value would not be
                        ' sent as SQL NULL.
                        If ReadProperty(_StartDateProperty).HasValue Then
                            .AddWithValue("@StartDate", ReadProperty(_StartDateProperty))
                        Else
                            .AddWithValue("@StartDate", DBNull.Value)
                        End If
                        If ReadProperty(_EndDateProperty).HasValue Then
                            .AddWithValue("@EndDate", ReadProperty(_EndDateProperty))
                        Else
                            .AddWithValue("@EndDate", DBNull.Value)
                        End If
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "APPLICATION_KEY")
                    End With

                    cmd.ExecuteNonQuery()

                    ' DirectCast requires the procedure to return exactly an Integer and a Date in
                    ' these parameters, otherwise an InvalidCastException is raised after the row
                    ' was written.
                    LoadProperty(_IdProperty, DirectCast(recordId.Value, Integer))
                    _LastModifiedDateTime = DirectCast(recordTimestamp.Value, Date)
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName

                    If Me.IsNew() Then
                        ' On insert the creation fields reuse the timestamp and user just
                        ' returned, so they match the last-modified values.
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                    'Write Application Audit Log : Create/Update
                    ApplicationLog.WriteEntry(Convert.ToInt32(recordId.Value), Me.GetType, "DebtorSpecialPrice", If(Me.IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))

                End Using
            End Using

            'Update child list 
            FieldManager.UpdateChildren(Me)

        End Sub

#End Region

#End Region

        ''' <summary>
        ''' Private explicit implementations, reachable only through ILockableObject, that forward
        ''' to the public Description and Id.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description() As String Implements Core.ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Id() As Integer Implements Core.ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

    End Class

End Namespace
