' Builds and checks bulk imports of product location rows, and maps import columns onto object
' properties. ProductLocationImportBase turns each savable preview row into its own SQL batch.
' Each batch runs the location import procedure inside a transaction and writes one audit entry
' per product. A cache refresh script is added after all the batches.
' ExtendedPropertyColumnMapping and PropertyColumnMapping let a column write to either an extended
' property found by name or a reflected property. Each mapping parses the text, writes the value
' and formats it back for SQL. ImportBusinessBase stores invalid-value messages per property, adds
' them to validation messages and drops them when that property changes.
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.General
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Reporting.Conditions
Imports Calvefen.Vision.Platform.UserSettings

Namespace Import


    ''' <summary>
    ''' Import of product location rows, whose SQL is built from the shared preview data and column
    ''' mappings.
    ''' </summary>
    <Serializable()> Public Class ProductLocationImportBase
        Inherits CalvefenImportBase(Of ProductLocationImportList, ProductLocationImport)

#Region "Constructors"

        Public Sub New()

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Permission is checked against the full type name of ProductImportBase, not this class,
        ''' so a user who may open the product import may also open this one.
        ''' </summary>
        Public Overrides ReadOnly Property CanAccessView As Boolean
            Get
                Return Principal.CurrentPrincipal().CanAccessObject(GetType(ProductImportBase).FullName)
            End Get

        End Property

        ''' <summary>
        ''' Names the object type that these imported rows update.
        ''' </summary>
        Public Overrides ReadOnly Property UpdateObjectType() As String

            Get
                Return "Product"

            End Get

        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Returns one transactional batch per savable row, in preview order, followed by a single
        ''' cache update script, so callers must run the list in order for the cache to reflect
        ''' every row.
        ''' </summary>
        Public Overrides Function GetScripts() As List(Of String)
            Dim tmp As New List(Of String)

            Const spl As String = "[ic].[importProductLocation]"
            ' The |COLUMNS| placeholder is replaced for each row with the argument list built from
            ' that row's mapped values.
            Dim qry As String = String.Format("EXEC {0} |COLUMNS| ", spl)
            Dim updateCacheScript As String = String.Format("EXEC {0} 'Product'", "[core].[updateCache]")
            ' The audit call refers to @ProductId, so it only works inside a batch that declares
            ' that variable first, as each row's batch does.
            Dim auditProduct As String = String.Format("EXEC {0} 'ic', 'Product', @ProductId, @ProductId, 'U'", "[admin].[changeLogMassUpdate]")
            ' Product codes already audited in this run, so that a product with several location
            ' rows is logged once. For example, three rows for product 42 put the audit call only
            ' in the first row's batch.
            Dim auditedProducts As New Dictionary(Of Integer, String)

            For Each itm As ProductLocationImport In _previewData
                If itm.IsSavable Then
                    Dim sql As String

                    Dim nsql As New System.Text.StringBuilder

                    nsql.AppendLine("BEGIN")
                    nsql.AppendLine("BEGIN TRAN")
                    ' The product code is written into the SQL text as a literal and becomes the
                    ' batch's @ProductId.
                    nsql.AppendLine(String.Format("DECLARE @ProductId AS INTEGER = {0}", itm.ProductCode))
                    If Not auditedProducts.ContainsKey(itm.ProductCode) Then
                        auditedProducts.Add(itm.ProductCode, itm.ProductCode.ToString)
                        nsql.AppendLine(auditProduct)
                    End If

                    sql = qry.Replace("|COLUMNS|", BuildInsertString(Mappings, itm, "@LastModifiedBy", "@ApplicationKey"))
                    sql = sql.Replace(String.Format("{0} = 0", "{0} = NULL"), "AlternatePurchaseLocationId")

                    nsql.AppendLine(sql)
                    nsql.AppendLine("COMMIT TRAN")
                    nsql.AppendLine("END")

                    tmp.Add(nsql.ToString)
                End If

                ' Progress is reported for every row, including rows skipped as not savable, so
                ' the count matches the full preview.
                If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
            Next

            ' The cache refresh is added even when no row was savable, so the list is never empty.
            tmp.Add(updateCacheScript)

            Return tmp
        End Function
#End Region

#Region "Validation"
        ''' <summary>
        ''' Re-runs every rule on each preview row in the update state. The UI callback fires before
        ''' each row's check so progress keeps pace with validation.
        ''' </summary>
        Public Overrides Sub DoCheckRulesWithLocking()

            For Each itm As ProductLocationImport In GetPreviewData()
                If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
                itm.CheckRules(ValidationRuleState.OnUpdate)
            Next

        End Sub
#End Region


    End Class

    ''' <summary>
    ''' Column mapping for an extended property, found by name on objects that implement
    ''' IExtendedProperty. Such a column is never required, never ignored on update and never
    ''' primary.
    ''' </summary>
    Public Class ExtendedPropertyColumnMapping
        Inherits ImportColumnMapping

#Region "Business Methods"

#Region "DESCRIPTION Property Declarations"
        ''' <summary>
        ''' Both values are copied from the source extended property once, in DataPortal_Create, and
        ''' are read-only afterwards.
        ''' </summary>
        Private Shared ReadOnly _EnumerationValues As Csla.PropertyInfo(Of ExtendedProperties.ExtendedPropertyValues) = RegisterProperty(Of ExtendedProperties.ExtendedPropertyValues)(GetType(ExtendedPropertyColumnMapping), New Csla.PropertyInfo(Of ExtendedProperties.ExtendedPropertyValues)("EnumerationValues"))
        Private Shared ReadOnly _name As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(ExtendedPropertyColumnMapping), New Csla.PropertyInfo(Of String)("ImportColumnName"))

#End Region

#End Region

#Region "Constructors"

        Private Sub New()

        End Sub

#End Region

#Region "Properties"

        Public Overrides ReadOnly Property IsRequiredOnNew As Boolean
            Get
                Return False
            End Get

        End Property

        Public Overrides ReadOnly Property IsRequiredOnUpdate As Boolean
            Get
                Return False
            End Get

        End Property

        Public Overrides ReadOnly Property IsIgnoredOnUpdate As Boolean
            Get
                Return False
            End Get

        End Property

        Public Overrides ReadOnly Property IsPrimary As Boolean
            Get
                Return False
            End Get

        End Property

        ''' <summary>
        ''' The table column is simply the extended property's name.
        ''' </summary>
        Public Overrides ReadOnly Property TableColumn As String
            Get

                Return ImportColumnName

            End Get

        End Property

        Public ReadOnly Property EnumerationValues As ExtendedProperties.ExtendedPropertyValues
            Get
                Return GetProperty(_EnumerationValues)
            End Get
        End Property

        Public Overrides ReadOnly Property CustomEditor As String
            Get
                ' A lookup editor is offered only when the property has enumeration values.
                ' Otherwise the empty string means no custom editor.
                If EnumerationValues Is Nothing OrElse EnumerationValues.Count = 0 Then Return ""
                Return "DevExpress.XtraEditors.Repository.RepositoryItemLookUpEdit"
            End Get
        End Property

        Public Overrides ReadOnly Property ImportColumnName As String
            Get
                Return GetProperty(_name)

            End Get

        End Property

#End Region

#Region "Methods"


        ''' <summary>
        ''' Parses the text with the extended property's own parser. A non-null input that parses to
        ''' Nothing is rejected with an exception and the old value is kept. A null input passes
        ''' through and sets the value to Nothing.
        ''' </summary>
        Public Overrides Sub SetValue(Of T As CalvefenBusinessBase(Of T))(obj As T, sval As String)

            Dim eprop As Calvefen.Vision.Platform.Core.ExtendedProperties.ExtendedProperty = CType(CType(obj, Object), ExtendedProperties.IExtendedProperty).ExtendedProperties(Me.ImportColumnName)
            Dim val As Object = eprop.ParseValue(sval)


            If val Is Nothing AndAlso sval IsNot Nothing Then Throw New ArgumentException(String.Format("Imported value of [{0}] is invalid. Value is not changed.", sval))
            eprop.ObjectValue = val

        End Sub


        ''' <summary>
        ''' Same parse and write, but a rejected value is reported through ErrorRoutine under
        ''' ImportClassProperty instead of throwing, and the property stays unchanged.
        ''' </summary>
        Public Overrides Sub SetValue(Of T As CalvefenBusinessBase(Of T))(obj As T, sval As String, oval As String, ErrorRoutine As Action(Of String, String), ImportClassProperty As String)

            Dim eprop As Calvefen.Vision.Platform.Core.ExtendedProperties.ExtendedProperty = CType(CType(obj, Object), ExtendedProperties.IExtendedProperty).ExtendedProperties(Me.ImportColumnName)
            Dim val As Object = eprop.ParseValue(sval)
            If val Is Nothing AndAlso sval IsNot Nothing Then
                ErrorRoutine.Invoke(ImportClassProperty, String.Format("Imported value of [{0}] is invalid. Value is not changed.", sval))
                Exit Sub
            End If

            eprop.ObjectValue = val

        End Sub

        Public Overrides Function GetFormattedValue(obj As Object) As String
            Dim val As Object = CType(obj, ExtendedProperties.IExtendedProperty).ExtendedProperties(Me.ImportColumnName).ObjectValue

            ' An empty value is emitted as two single quotes, an empty SQL string literal, rather
            ' than as NULL.
            If val Is Nothing Then Return "''"

            ' Formatting is chosen from the runtime type of the stored value, because an extended
            ' property's declared type is only Object.
            Return FormatValue(val.GetType, val)

        End Function

#Region "Create"

        Public Shared Function NewMapping(prop As Core.ExtendedProperties.ExtendedProperty) As ExtendedPropertyColumnMapping

            ' Creation goes through the CSLA data portal with the source property as criteria.
            ' RunLocal on DataPortal_Create keeps it in the calling process.
            Return Csla.DataPortal.Create(Of ExtendedPropertyColumnMapping)(prop)

        End Function

        <Csla.RunLocal()> Private Sub DataPortal_Create(prop As Core.ExtendedProperties.ExtendedProperty)

            LoadProperty(_name, prop.Name)
            LoadProperty(_EnumerationValues, prop.EnumerationValues)
        End Sub

#End Region


#End Region

    End Class

    ''' <summary>
    ''' Base for import row objects, generic over its own subclass so that shared rules can be typed
    ''' to it.
    ''' </summary>
    Public MustInherit Class ImportBusinessBase(Of T As ImportBusinessBase(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements ICustomMessages


#Region "Business Methods"

#Region "Properties"

        Private Shared ReadOnly _InvalidValues As Csla.PropertyInfo(Of Dictionary(Of String, String)) = RegisterProperty(Of Dictionary(Of String, String))(Function(c) c.InvalidValues)

        ''' <summary>
        ''' The dictionary is created on first read and stored with LoadProperty, so later reads
        ''' return that same instance without marking the object dirty.
        ''' </summary>
        Public ReadOnly Property InvalidValues As Dictionary(Of String, String)
            Get
                Dim tmp As Dictionary(Of String, String) = GetProperty(_InvalidValues)

                If tmp Is Nothing Then
                    tmp = New Dictionary(Of String, String)
                    LoadProperty(_InvalidValues, tmp)
                End If
                Return tmp
            End Get
        End Property

        ''' <summary>
        ''' The code a fetch found no record under, when it is not a number (a number is kept as
        ''' the Id instead); Code reports it back. Set by KeepRequestedCode.
        ''' </summary>
        Protected ReadOnly Property FetchCode As String
            Get
                Return _FetchCode
            End Get
        End Property
        Private _FetchCode As String

        ''' <summary>
        ''' Keeps a requested code that matched no record: as the Id when it is a number, else in
        ''' FetchCode, so that Code still reports the requested value.
        ''' </summary>
        Protected Sub KeepRequestedCode(idProperty As PropertyInfo(Of Integer), code As String)
            Dim fetchId As Integer
            ' For example, "17" is kept as Id 17, while "AB-17" is kept in FetchCode.
            If Integer.TryParse(code, fetchId) Then
                LoadProperty(idProperty, fetchId)
            Else
                _FetchCode = code
            End If
        End Sub

#End Region

#End Region

#Region "Constructors"

        Protected Sub New()

        End Sub

#End Region

#Region "Validation"

        ''' <summary>
        ''' Puts CheckInitializing on every registered property at priority -5, ahead of rules at
        ''' the default priority, so it can stop them before they run.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            For Each prop As Csla.Core.IPropertyInfo In FieldManager.GetRegisteredProperties
                ValidationRules.AddRule(Of T)(AddressOf CheckInitializing, prop, -5)
            Next

        End Sub

        Protected Shared Function CheckInitializing(target As T, e As Csla.Validation.RuleArgs) As Boolean

            ' On an existing object, rules are skipped for any property other than ID (in any
            ' letter case) that has not been changed. New objects and the ID property are always
            ' fully checked.
            If Not target.IsNew AndAlso Not e.PropertyName.ToUpper.Equals("ID") AndAlso Not target.FieldManager.IsFieldDirty(target.FieldManager.GetRegisteredProperties.First(Function(obj) obj.Name = e.PropertyName)) Then
                e.StopProcessing = True

            End If

            ' Always passes, since it only decides whether later rules run.
            Return True
        End Function

        Protected Shared Function CountryIsRequired(target As T, e As Csla.Validation.RuleArgs) As Boolean
            'This will ensure that we have a Country FOr all fields when any of the fiels allready Have vlaues for addresses..

            e.Severity = Csla.Validation.RuleSeverity.Error
            ' The prefix comes from the property name, so PostalCity checks PostalCountry. A name
            ' with none of the three prefixes checks a property named just Country.
            Dim PPrefix As String = If(e.PropertyName.StartsWith("Postal"), "Postal", If(e.PropertyName.StartsWith("Physical"), "Physical", If(e.PropertyName.StartsWith("Delivery"), "Delivery", "")))
            e.Description = String.Format("{0} Country must be provided for address when providing any other {1} address information ", PPrefix, PPrefix)

            ' The country property is read by name and cast to String, so it must exist and be a
            ' string on the target.
            Dim CountryVal As String = DirectCast(Csla.Utilities.CallByName(target, String.Format("{0}Country", PPrefix), Csla.CallType.Get, Nothing), String)

            ' The rule breaks only when the country is blank and the checked property has a value.
            ' For example, PostalCity "Paris" with an empty PostalCountry fails with the Postal
            ' message.
            If e.PropertyName.StartsWith("Postal") AndAlso String.IsNullOrWhiteSpace(CountryVal) AndAlso Not String.IsNullOrWhiteSpace(DirectCast(Csla.Utilities.CallByName(target, e.PropertyName, Csla.CallType.Get, Nothing), String)) Then
                Return False
            ElseIf e.PropertyName.StartsWith("Physical") AndAlso String.IsNullOrWhiteSpace(CountryVal) AndAlso Not String.IsNullOrWhiteSpace(DirectCast(Csla.Utilities.CallByName(target, e.PropertyName, Csla.CallType.Get, Nothing), String)) Then
                Return False
            ElseIf e.PropertyName.StartsWith("Delivery") AndAlso String.IsNullOrWhiteSpace(CountryVal) AndAlso Not String.IsNullOrWhiteSpace(DirectCast(Csla.Utilities.CallByName(target, e.PropertyName, Csla.CallType.Get, Nothing), String)) Then
                Return False
            ElseIf String.IsNullOrWhiteSpace(CountryVal) AndAlso Not String.IsNullOrWhiteSpace(DirectCast(Csla.Utilities.CallByName(target, e.PropertyName, Csla.CallType.Get, Nothing), String)) Then
                'General...
                Return False

            End If

            Return True

        End Function

#End Region

#Region "Methods"
        ''' <summary>
        ''' Adds the stored invalid-value message for a property to the validation text. With
        ''' existing text it is appended on a new line and the severity is kept. With none it
        ''' becomes the only message and is shown as a Warning.
        ''' </summary>
        Public Sub GetMessage(propertyName As String, ByRef messageText As String, ByRef messageType As Csla.Validation.RuleSeverity) Implements ICustomMessages.GetMessage
            If InvalidValues.ContainsKey(propertyName) Then
                Dim msg As String = InvalidValues(propertyName)
                If Not String.IsNullOrWhiteSpace(messageText) Then
                    messageText = String.Format("{0}{1}{2}", messageText, Environment.NewLine, msg)
                Else
                    messageText = msg
                    messageType = Csla.Validation.RuleSeverity.Warning

                End If

            End If

        End Sub

#End Region

#Region "Events"

        ''' <summary>
        ''' When an extended property child changes, its stored invalid-value message is cleared
        ''' under the child's name, so an outdated message is no longer shown.
        ''' </summary>
        Private Sub ImportBusinessBase_ChildChanged(sender As Object, e As Csla.Core.ChildChangedEventArgs) Handles MyBase.ChildChanged
            Dim ep As ExtendedProperties.ExtendedProperty = TryCast(e.ChildObject, ExtendedProperties.ExtendedProperty)
            If ep IsNot Nothing Then InvalidValues.Remove(ep.Name)
        End Sub

        ''' <summary>
        ''' Clears a property's stored message before the property changes, so a new value starts
        ''' without the old import complaint.
        ''' </summary>
        Private Sub ImportBusinessBase_PropertyChanging(sender As Object, e As System.ComponentModel.PropertyChangingEventArgs) Handles MyBase.PropertyChanging
            InvalidValues.Remove(e.PropertyName)
        End Sub

#End Region

    End Class


    ''' <summary>
    ''' Column mapping for an ordinary property reached through reflection. Its flags, table column
    ''' and editor come from attributes on that property.
    ''' </summary>
    Public Class PropertyColumnMapping
        Inherits ImportColumnMapping

#Region "Declarations"

        ''' <summary>
        ''' Set only in DataPortal_Create. Every member below reads it.
        ''' </summary>
        Private _prop As System.Reflection.PropertyInfo

#End Region

#Region "Constructors"

        Private Sub New()

        End Sub

#End Region

#Region "Properties"

        Public Overrides ReadOnly Property IsRequiredOnUpdate As Boolean
            Get
                ' The flags depend only on whether an attribute is present. Inherited attributes
                ' are not looked at.
                Return _prop.GetCustomAttributes(GetType(RequiredForUpdateAttribute), False).Length > 0

            End Get

        End Property

        Public Overrides ReadOnly Property IsRequiredOnNew As Boolean
            Get

                Return _prop.GetCustomAttributes(GetType(RequiredForNewAttribute), False).Length > 0

            End Get

        End Property

        Public Overrides ReadOnly Property IsIgnoredOnUpdate As Boolean
            Get
                Return _prop.GetCustomAttributes(GetType(IgnoreForUpdateAttribute), False).Length > 0

            End Get

        End Property

        Public ReadOnly Property ImportAttrib As ImportPropertyAttribute
            Get
                ' Only the first ImportPropertyAttribute is used. Nothing comes back when the
                ' property has none.
                Dim attribs() As Object = _prop.GetCustomAttributes(GetType(ImportPropertyAttribute), False)
                If attribs.Length > 0 Then
                    Return TryCast(attribs(0), ImportPropertyAttribute)
                End If
                Return Nothing

            End Get

        End Property

        Public Overrides ReadOnly Property IsPrimary As Boolean
            Get
                ' A property without the import attribute is never primary.
                If ImportAttrib Is Nothing Then Return False
                Return ImportAttrib.PropertyParent = ImportPropertyAttribute.PropertyParentType.Primary

            End Get

        End Property

        Public Overrides ReadOnly Property TableColumn As String
            Get
                ' The parameter marker is stripped, so "@ProductId" gives "ProductId". A property
                ' without the attribute gives Nothing.
                Return ImportAttrib?.TableColumn.Replace("@", "")


            End Get

        End Property

        Public Overrides ReadOnly Property CustomEditor As String
            Get
                Return ImportAttrib?.LookupEditor

            End Get

        End Property

        Public Overrides ReadOnly Property ImportColumnName As String
            Get
                Return _prop.Name

            End Get

        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Converts the text to the property's type and leaves the object untouched when the
        ''' current value already equals it, so no permission check or change event happens then.
        ''' Otherwise it throws when the property cannot be written.
        ''' </summary>
        Public Overrides Sub SetValue(Of T As CalvefenBusinessBase(Of T))(obj As T, sval As String)
            Dim val As Object = ConvertValue(_prop.PropertyType, sval)
            Dim c As Object = _prop.GetValue(obj, Nothing)

            If c IsNot Nothing AndAlso c.Equals(val) Then Exit Sub

            If Not obj.CanWriteProperty(Me.ImportClassProperty) Then Throw New System.MethodAccessException(String.Format("Cannot write to this property. Imported value of [{0}] ignored.", sval))
            Try
                _prop.SetValue(obj, val, Nothing)
            Catch ex As System.Reflection.TargetInvocationException
                ' Reflection wraps setter errors, so the inner exception is thrown to show the
                ' setter's own error to the caller.
                Throw ex.InnerException

            End Try


        End Sub

        ''' <summary>
        ''' Same flow, but problems go to ErrorRoutine instead of being thrown. The permission
        ''' message quotes the original text oval, and a setter failure reports the caught
        ''' exception's message.
        ''' </summary>
        Public Overrides Sub SetValue(Of T As CalvefenBusinessBase(Of T))(obj As T, sval As String, oval As String, ErrorRoutine As Action(Of String, String), ImportClassProperty As String)
            Dim val As Object = ConvertValue(_prop.PropertyType, sval)
            Dim c As Object = _prop.GetValue(obj, Nothing)

            If c IsNot Nothing AndAlso c.Equals(val) Then Exit Sub

            If Not obj.CanWriteProperty(ImportClassProperty) Then
                ErrorRoutine.Invoke(ImportClassProperty, String.Format("Cannot write to this property. Imported value of [{0}] ignored.", oval))
                Exit Sub
            End If
            Try
                _prop.SetValue(obj, val, Nothing)

            Catch ex As System.Reflection.TargetInvocationException
                ErrorRoutine.Invoke(ImportClassProperty, ex.Message)

                Exit Sub

            End Try


        End Sub

        Public Overrides Function GetFormattedValue(obj As Object) As String
            Dim val As String = FormatValue(_prop.PropertyType, _prop.GetValue(obj, Nothing))

            ' A zero in an Integer property that uses a lookup editor means no selection and is
            ' emitted as SQL null. Every other value, such as 0 in a plain integer column, keeps
            ' its formatted text.
            If Not _prop.PropertyType Is GetType(Integer) OrElse Not val.Equals("0") OrElse String.IsNullOrEmpty(ImportAttrib.LookupEditor) Then Return val

            Return "null"


        End Function

#Region "Factory Methods"

        Public Shared Function NewMapping(prop As System.Reflection.PropertyInfo) As PropertyColumnMapping


            ' Created through the CSLA data portal with the reflected property as criteria.
            ' RunLocal keeps creation in the calling process.
            Return Csla.DataPortal.Create(Of PropertyColumnMapping)(prop)

        End Function

#Region "Data Access"

        <Csla.RunLocal()> Private Sub DataPortal_Create(prop As System.Reflection.PropertyInfo)

            _prop = prop

        End Sub


#End Region

#End Region

#End Region

    End Class

End Namespace
