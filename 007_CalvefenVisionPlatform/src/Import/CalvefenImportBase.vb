Imports System.Linq.Expressions
Imports System.Data.SqlClient

Namespace Import

    ''' <summary>
    ''' Base class implementation to be used by all VISION Business Domain classes that support data import
    ''' </summary>
    ''' <remarks>
    ''' Inherit from this base class when implementing a new business domain object.
    ''' To use, inherit from CalvefenImportBase(Of List, Item)
    ''' </remarks>
    <Serializable()> _
    Public Class CalvefenImportBase(Of T As {Core.CalvefenBusinessListBase(Of T, C)}, C As {Core.CalvefenBusinessBase(Of C)})
        Inherits ImportBase

        ''' <summary>
        ''' Fetches the preview list through the CSLA data portal, using a Criteria built from the
        ''' source data, the column mappings and the update-only flag, and stores it in
        ''' _previewData. The count properties and GetPreviewData read this stored list afterwards.
        ''' </summary>
        Protected Overrides Sub FetchPreviewData()
            _previewData = Csla.DataPortal.Fetch(Of T)(New Criteria(Me.SourceData, Me.Mappings, Me.isUpdateOnly))
        End Sub

        ''' <summary>
        ''' TryCast returns Nothing, without throwing, when the stored preview data is not a T,
        ''' including before FetchPreviewData has run.
        ''' </summary>
        Protected Function GetPreviewData() As T
            Return TryCast(_previewData, T)
        End Function


#Region " Override Properties "

        Public Overrides ReadOnly Property UpdateObjectType() As String
            Get
                Return Nothing
            End Get
        End Property

        Public Overrides Function GetScripts() As System.Collections.Generic.List(Of String)
            Throw New NotImplementedException("This method must be implemented")
        End Function
        
#End Region

#Region " IDataImportValidation Implementation "

        Public Overrides ReadOnly Property Count() As Integer
            Get
                Return Me.PreviewData.Count
            End Get
        End Property

        ''' <summary>
        ''' The counts below are not exclusive groups. For example, an item that is invalid and not
        ''' dirty counts both here and in UnchangedCount.
        ''' </summary>
        Public Overrides ReadOnly Property InvalidCount() As Integer
            Get
                Return (From item As C In Me.PreviewData Where item.IsValid = False).Count()
            End Get
        End Property

        ''' <summary>
        ''' A new item counts only while it is also valid, so an invalid new item is counted only by
        ''' InvalidCount.
        ''' </summary>
        Public Overrides ReadOnly Property NewCount() As Integer
            Get
                Return (From item As C In Me.PreviewData Where item.IsValid = True AndAlso item.IsNew = True).Count()
            End Get
        End Property

        Public Overrides ReadOnly Property PreviewDataType() As Type
            Get
                Return GetType(C)
            End Get
        End Property

        Public Overrides ReadOnly Property PreviewListDataType() As Type
            Get
                Return GetType(T)
            End Get
        End Property

        ''' <summary>
        ''' Existing rows are counted only when they are valid, not new and dirty. A valid,
        ''' unmodified existing row falls under UnchangedCount instead.
        ''' </summary>
        Public Overrides ReadOnly Property UpdateCount() As Integer
            Get
                Return (From item As C In Me.PreviewData Where item.IsValid = True AndAlso item.IsNew = False AndAlso item.IsDirty = True).Count()
            End Get
        End Property

        ''' <summary>
        ''' Validity is not checked here, so invalid but clean items are included.
        ''' </summary>
        Public Overrides ReadOnly Property UnchangedCount() As Integer
            Get
                Return (From item As C In Me.PreviewData Where item.IsDirty = False).Count()
            End Get
        End Property

        ''' <summary>
        ''' Relies on the item's own IsSavable rather than combining the flags above.
        ''' </summary>
        Public Overrides ReadOnly Property SavableCount() As Integer
            Get
                Return (From item As C In Me.PreviewData Where item.IsSavable = True).Count()
            End Get
        End Property

#End Region

#Region " Scripting Methods "

        ''' <summary>
        ''' Builds a full UPDATE statement from the primary-table mappings of properties the object
        ''' can write that are not ignored on update. KeyValue is inserted as given, so the caller
        ''' supplies it already formatted for SQL.
        ''' </summary>
        Protected Friend Function BuildUpdateString(ColMappings As ImportColumnMappingList, obj As C, TableName As String, KeyColumn As String, KeyValue As String, _
                                                    LastModifiedByParameterName As String, LastModifiedOnParameterName As String) As String
            Dim str As String

            str = Me.BuildFieldsString(ColMappings, obj, False, True, True)

            ' When no column passes the filters, the empty or blank text is returned as it is, so
            ' callers can test for it and skip the statement.
            If String.IsNullOrWhiteSpace(str) Then
                Return str
            End If

            ' Only the last-modified-by name is tested, and the last-modified-on column is set
            ' only in the Else branch. For example, table T, key Id = 5 and a Name mapping give
            ' "UPDATE T SET [Name] = <value> WHERE Id = 5".
            If String.IsNullOrEmpty(LastModifiedByParameterName) = True Then
                str = String.Format("UPDATE {0} SET {1} WHERE {2} = {3}", TableName, str, KeyColumn, KeyValue)
            Else
                ' Single quotes in the user name are doubled so the name stays inside its N'...'
                ' literal.
                str = String.Format("UPDATE {0} SET {1} = GETDATE(), {2} = N'{3}', {4} WHERE {5} = {6}", _
                                    TableName, LastModifiedOnParameterName, LastModifiedByParameterName, Security.Principal.CurrentPrincipal().UserName.Replace("'", "''"), str, _
                                    KeyColumn, KeyValue)
            End If

            Return str

        End Function

        ''' <summary>
        ''' Produces one INSERT into the object's extended-property table. It contains ObjectId plus
        ''' every selected extended-property mapping, with no writable or ignored-on-update
        ''' filtering, and the result ends with a line break.
        ''' </summary>
        Protected Friend Function BuildExtendedPropertyInsert(ColMappings As ImportColumnMappingList, obj As C) As String
            ' DirectCast throws InvalidCastException when C does not implement IExtendedProperty.
            Dim ext As Core.ExtendedProperties.IExtendedProperty = DirectCast(obj, Core.ExtendedProperties.IExtendedProperty)
            Dim properties As List(Of ImportColumnMapping)
            Dim sbFields As New Text.StringBuilder
            Dim sbValues As Text.StringBuilder
            Dim sb As New Text.StringBuilder

            properties = (From i As ImportColumnMapping In ColMappings _
                          Where TypeOf i Is ExtendedPropertyColumnMapping AndAlso i.IsSelected ).ToList()

            If properties.Count = 0 Then
                Return String.Empty
            End If

            ' ObjectId takes @Id, so the surrounding script must declare and set @Id. For example,
            ' two mappings Colour and Size give "INSERT INTO tbl (ObjectId, [Colour], [Size])
            ' VALUES (@Id, v1, v2)".
            sbFields = New Text.StringBuilder("ObjectId")
            sbValues = New Text.StringBuilder("@Id")

            For Each p As ImportColumnMapping In properties
                sbFields.Append(", ").Append(String.Format("[{0}]", p.TableColumn))
                sbValues.Append(", ").Append(p.GetFormattedValue(obj))
            Next

            sb.AppendLine(String.Format("INSERT INTO {0} ({1}) VALUES ({2})", _
                                    ext.ExtendedProperties.TableName, sbFields, sbValues))

            Return sb.ToString()
        End Function

        Protected Friend Function BuildExtendedPropertyUpdate(ColMappings As ImportColumnMappingList, obj As C) As String
            Dim ext As Core.ExtendedProperties.IExtendedProperty = DirectCast(obj, Core.ExtendedProperties.IExtendedProperty)
            Dim properties As List(Of ImportColumnMapping)
            Dim sb As New Text.StringBuilder

            properties = (From i As ImportColumnMapping In ColMappings _
                          Where TypeOf i Is ExtendedPropertyColumnMapping AndAlso i.IsSelected).ToList()

            If properties.Count = 0 Then
                Return String.Empty
            End If

            ' isUpdate is True here, so the UPDATE sets only writable properties that are not
            ' ignored on update. The fallback INSERT still writes all selected extended-property
            ' mappings.
            sb.AppendLine(String.Format("UPDATE {0} SET {1} WHERE {2}", _
                                        ext.ExtendedProperties.TableName, BuildFieldsString(properties, obj, False, False, True), _
                                        "ObjectId = @Id"))
            ' @@rowcount is read right after the UPDATE, so no statement may be placed between the
            ' two.
            sb.AppendLine("IF @@rowcount = 0")
            sb.AppendLine("BEGIN")
            sb.Append(BuildExtendedPropertyInsert(ColMappings, obj))
            sb.AppendLine("END")

            Return sb.ToString()

        End Function

        Protected Friend Function BuildInsertString(ColMappings As ImportColumnMappingList, obj As C, _
                                                    CreateByParameterName As String, ApplicationKeyParameterName As String) As String
            Dim str As String

            ' isStoredProc True keeps mappings marked ignored-on-update, because a new record
            ' needs every value.
            str = BuildFieldsString(From i As ImportColumnMapping In ColMappings _
                                    Where TypeOf i Is PropertyColumnMapping, obj, True, False, False)

            ' When a creator parameter name is given, the creator (set to the current user name)
            ' and the application key parameter are put in front of the mapped arguments.
            If String.IsNullOrEmpty(CreateByParameterName) = False Then
                str = String.Format("{0} = N'{1}', {2} = N'{3}', {4}", CreateByParameterName, Security.Principal.CurrentPrincipal().UserName.Replace("'", "''"), ApplicationKeyParameterName, "Vision453609U", str)
            End If

            Return str

        End Function

        Protected Friend Function BuildAddressUpdateStatements(table As String, key As String, obj As C, AddressType As Core.Enumerations.AddressType) As String
            Dim str As String
            Dim sql As String
            ' |COLUMNS| is a placeholder that is replaced once the SET list is known. The address
            ' type is compared by its integer value.
            sql = String.Format("UPDATE {0} SET |COLUMNS| WHERE {1} = @Id AND {2} = {3}", table, key, "AddressTypeId", CInt(AddressType))
            Dim columns As IEnumerable(Of ImportColumnMapping) = Nothing
            Dim values As String = ""
            ' Formatting an enum value yields its member name, which serves as the property
            ' prefix.
            Dim clsPrefix = String.Format("{0}", AddressType)

            ' The prefix is stripped from every place it occurs in the table column name. For
            ' example, with prefix "Delivery", the column DeliveryPostcode becomes [Postcode].
            columns = (From p As ImportColumnMapping In Mappings.SelectedMappings
                    Where p.ImportClassProperty.StartsWith(clsPrefix) And Not p.ImportClassProperty.Contains("Instructions") _
                    And Not p.ImportClassProperty.Contains("AccountRequired")).ToList()

            ' For delivery addresses, only the primary row is updated.
            If AddressType = Core.Enumerations.AddressType.Delivery Then
                sql &= String.Format(" AND {0} = 1", "IsPrimary")
            End If

            If columns.Count > 0 Then
                values = BuildFieldsString(columns, obj, False, False, False, clsPrefix)
                If values.Trim.Length > 0 Then
                    str = sql.Replace("|COLUMNS|", values)
                Else
                    str = ""
                End If
            Else
                str = ""
            End If

            Return str
        End Function

        Protected Friend Function BuildBankUpdateStatements(table As String, key As String, obj As C) As String
            Dim str As String
            Dim sql As String
            sql = String.Format("UPDATE {0} SET |COLUMNS| WHERE {1} = @Id", table, key)

            Dim columns As IEnumerable(Of ImportColumnMapping) = Nothing
            Dim values As String = ""
            Dim clsPrefix = String.Format("{0}", "BankAccount")

            columns = (From p As ImportColumnMapping In Mappings.SelectedMappings
                    Where p.ImportClassProperty.StartsWith(clsPrefix)).ToList()
            If columns.Count > 0 Then
                values = BuildFieldsString(columns, obj, False, False, False, clsPrefix)
                If values.Trim.Length > 0 Then
                    str = sql.Replace("|COLUMNS|", values)
                Else
                    str = String.Empty
                End If
            Else
                str = String.Empty
            End If

            Return str
        End Function


        ''' <summary>
        ''' Same pattern again, for mappings whose class property starts with "Contact".
        ''' </summary>
        Protected Friend Function BuildContactUpdateStatements(table As String, key As String, obj As C) As String
            Dim str As String
            Dim sql As String
            sql = String.Format("UPDATE {0} SET |COLUMNS| WHERE {1} = @Id", table, key)

            Dim columns As IEnumerable(Of ImportColumnMapping) = Nothing
            Dim values As String = ""
            Dim clsPrefix = String.Format("{0}", "Contact")

            columns = (From p As ImportColumnMapping In Mappings.SelectedMappings
                    Where p.ImportClassProperty.StartsWith(clsPrefix)).ToList()
            If columns.Count > 0 Then
                values = BuildFieldsString(columns, obj, False, False, False, clsPrefix)
                If values.Trim.Length > 0 Then
                    str = sql.Replace("|COLUMNS|", values)
                Else
                    str = String.Empty
                End If
            Else
                str = String.Empty
            End If

            Return str
        End Function


        Protected Friend Function BuildDocumentOptionUpdateStatements(table As String, key As String, obj As C, tranType As Core.Enumerations.TransactionType) As String
            Dim str As String
            Dim columnId As String = ""
            Dim foreignKey As String = ""
            Dim columnOutputMethod As String = ""
            Dim columnReportData As String = ""

            ' Column names are set only for these two tables. For any other table they stay empty
            ' strings.
            If table = "[dr].[CustomerDocumentOption]" Then
                columnId = "TransactionTypeId"
                foreignKey = "CustomerId"
                columnOutputMethod = "OutputMethodId"
                columnReportData = "ReportData"
            ElseIf table = "[cr].[SupplierDocumentOption]" Then
                columnId = "TransactionTypeId"
                foreignKey = "SupplierId"
                columnOutputMethod = "OutputMethodId"
                columnReportData = "ReportData"
            End If

            ' A matched row is updated. An unmatched row is inserted, with an empty ReportData,
            ' only when the new value is not NULL.
            Dim sql As String = String.Format( _
                "MERGE INTO {0} AS TARGET " & _
                " USING (SELECT @Id , {3} AS TransactionTypeId ) AS SOURCE (ID, TransactionTypeId ) ON (TARGET.{4} = SOURCE.ID AND TARGET.{5} = SOURCE.{5}) " & _
                "WHEN MATCHED THEN " & _
                "  UPDATE SET |COLUMNS| " & _
                "WHEN NOT MATCHED BY TARGET AND |NEWCOLUMNVALUE| IS NOT NULL THEN " & _
                "  INSERT({4}, {5}, {6}, {7}) VALUES(@ID, {3}, |OUTPUTMETHODVALUE-INSERT|, ''); ", _
                table, key, columnId, CInt(tranType), foreignKey, columnId, columnOutputMethod, columnReportData)

            Dim columns As IEnumerable(Of ImportColumnMapping) = Nothing
            Dim values As String = ""
            ' Parsing the name back into the enum and formatting it again gives the member name,
            ' which is used as the property prefix.
            Dim clsPrefix = String.Format("{0}", [Enum].Parse(GetType(Core.Enumerations.TransactionType), tranType.ToString).ToString)

            columns = (From p As ImportColumnMapping In Mappings.SelectedMappings
                    Where p.ImportClassProperty.StartsWith(clsPrefix)).ToList()
            If columns.Count > 0 Then
                values = BuildFieldsString(columns, obj, False, False, False, Nothing)
                ' Any "@" followed by the prefix is removed from the formatted SET list.
                values = values.Replace("@" & clsPrefix, "")
                If values.Trim.Length > 0 Then
                    ' Renames the mapped output-method column to the real column name, and turns a
                    ' zero value into NULL.
                    values = values.Replace(clsPrefix & "OutputMethod", columnOutputMethod)
                    values = values.Replace(String.Format("[{0}] = 0", columnOutputMethod), String.Format("[{0}] = NULL", columnOutputMethod))
                    sql = sql.Replace("|COLUMNS|", values)
                    ' Takes the text after the first "=", meaning the first assignment's value.
                    ' For example, "[OutputMethodId] = 2" inserts 2. A zero becomes " NULL", so
                    ' the condition " NULL IS NOT NULL" fails and no row is inserted.
                    sql = sql.Replace("|OUTPUTMETHODVALUE-INSERT|", values.Substring(values.IndexOf("=") + 1))
                    sql = sql.Replace("|NEWCOLUMNVALUE|", values.Substring(values.IndexOf("=") + 1))
                    str = sql
                Else
                    str = ""
                End If
            Else
                str = ""
            End If

            Return str
        End Function

        ''' <summary>
        ''' A contact receives a document type while a row for it stands in the contact's document
        ''' option table. The contact's Boolean property named after the transaction type, when
        ''' mapped, adds the row (True) or removes it (False). @Id holds the key value.
        ''' </summary>
        Protected Friend Function BuildContactDocumentOptionUpdateStatements(table As String, key As String, obj As C, tranType As Core.Enumerations.TransactionType) As String
            Dim propertyName As String = tranType.ToString()
            ' When no selected mapping targets the property named after the transaction type, no
            ' statement is produced at all.
            If Not Mappings.SelectedMappings.Any(Function(p) p.ImportClassProperty = propertyName) Then Return String.Empty

            ' Reads the Boolean property late-bound by name. CBool throws when the returned value
            ' cannot be converted.
            If CBool(CallByName(obj, propertyName, Microsoft.VisualBasic.CallType.Get)) Then
                ' IF NOT EXISTS keeps repeated imports from adding duplicate rows, and the DELETE
                ' below is equally safe to repeat.
                Return String.Format("IF NOT EXISTS (SELECT NULL FROM {0} WHERE {1} = @Id AND TransactionTypeId = {2}) INSERT INTO {0} ({1}, TransactionTypeId) VALUES (@Id, {2}); ", table, key, CInt(tranType))
            End If
            Return String.Format("DELETE FROM {0} WHERE {1} = @Id AND TransactionTypeId = {2}; ", table, key, CInt(tranType))
        End Function

        ''' <summary>
        ''' Joins the mappings that pass every filter into a comma-separated assignment list. It
        ''' returns an empty string when none pass, and the callers above use that to skip a
        ''' statement.
        ''' </summary>
        Protected Friend Function BuildFieldsString(ColMappings As IEnumerable(Of ImportColumnMapping), obj As C, _
                                                    Optional ByVal isStoredProc As Boolean = False, _
                                                    Optional ByVal PrimaryTableOnly As Boolean = True, _
                                                    Optional ByVal isUpdate As Boolean = False, _
                                                    Optional ByVal removePrefix As String = Nothing) As String
            Dim sb As New Text.StringBuilder

            For Each p As ImportColumnMapping In ColMappings
                ' Filters in order: during updates the object must allow writing the property,
                ' then the primary-table restriction applies, then ignored-on-update columns are
                ' dropped unless the output is for a stored procedure.
                If (isUpdate = False OrElse obj.CanWriteProperty(p.ImportClassProperty)) Then
                    If PrimaryTableOnly = False OrElse p.IsPrimary Then
                        If (isStoredProc = True OrElse p.IsIgnoredOnUpdate = False) Then
                            Dim s As String = p.GetFormattedValue(obj)
                            Dim column As String = p.TableColumn

                            If sb.Length > 0 Then
                                sb.Append(", ")
                            End If

                            ' Replace removes every occurrence of the prefix, not just a leading
                            ' one.
                            If removePrefix IsNot Nothing Then
                                column = column.Replace(removePrefix, "")
                            End If

                            ' Stored procedures take "@Column = value" arguments, while SQL SET
                            ' clauses use "[Column] = value".
                            If isStoredProc = True Then
                                sb.Append(String.Format("@{0} = {1}", column, s))
                            Else
                                sb.Append(String.Format("[{0}] = {1}", column, s))
                            End If
                        End If
                    End If
                End If
            Next

            Return sb.ToString

        End Function

        Public Overrides Sub DoCheckRulesWithLocking()

        End Sub
#End Region

#Region " IDataImportPerform Implementations "

        Public Overrides Sub LockRecords()
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Delegates to the full overload, reading each item's key from a property named "Id".
        ''' </summary>
        Public Overrides Sub LockRecords(lockingStoredProcedure As String, lockingStoredProcedureParameter As String)
            ' not a universal solution, but should work for most domain objects
            LockRecords("Id", lockingStoredProcedure, lockingStoredProcedureParameter)
        End Sub

        ''' <summary>
        ''' Collects the distinct integer keys of the preview items into a one-column DataTable. It
        ''' sends that table as a single parameter to the locking stored procedure, which is not
        ''' called when there are no keys.
        ''' </summary>
        Public Overrides Sub LockRecords(idFieldName As String, lockingStoredProcedure As String, lockingStoredProcedureParameter As String)

            Using dt As New DataTable()

                dt.Columns.Add("Id", GetType(System.Int32))

                ' The key property is found by reflection on each item's runtime type.
                ' Convert.ToInt32 turns Nothing into 0 and throws on non-numeric values, and
                ' Distinct stops the same key being added twice.
                For Each id In (From p As C In GetPreviewData() Select Convert.ToInt32(p.GetType.GetProperty(idFieldName).GetValue(p, Nothing))).Distinct()
                    dt.Rows.Add(id)
                Next

                ' LOCK ROWS (launch stored procedure to lock records here...)
                If dt.Rows.Count > 0 Then Core.Data.ScalarCommand.ExecuteNonQuery(lockingStoredProcedure, New Dictionary(Of String, Object) From {{lockingStoredProcedureParameter, dt}}, False)

            End Using

        End Sub

        ''' <summary>
        ''' Access is checked against the runtime type's full name, so each derived import class is
        ''' authorised under its own name.
        ''' </summary>
        Public Overrides ReadOnly Property CanAccessView() As Boolean
            Get
                Dim objName As String = Me.GetType().FullName
                Return (Security.Principal.CurrentPrincipal().CanAccessObject(Me.GetType().FullName))
            End Get
        End Property


#End Region


    End Class


End Namespace
