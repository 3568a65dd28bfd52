' Loads, validates and writes service items during a data import. ServiceItemImport is a CSLA
' business object whose registered properties carry ImportProperty attributes naming the SQL
' parameter or lookup editor for each column. GetServiceItem fetches one item by code from the
' export view, or builds a new object with that code preset when no row matches.
' ServiceItemImportBase re-runs rules on the previewed objects and turns each savable one into a
' transaction batch that inserts or updates it, then adds one cache refresh at the end. IsSavable,
' which reflects the rules last run, decides which records reach the scripts.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Validation

Namespace Import

    ''' <summary>
    ''' Holds one service item row for import. Every field lives in CSLA managed property storage
    ''' registered as a shared PropertyInfo. Access through GetProperty and SetProperty runs
    ''' authorization, rule checks and change tracking, while LoadProperty in the data access
    ''' methods writes values without them.
    ''' </summary>
    <Serializable>
    <System.ComponentModel.TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of ServiceItemImport)))>
    Public Class ServiceItemImport
        Inherits ImportBusinessBase(Of ServiceItemImport)
        Implements Core.ExtendedProperties.IExtendedProperty
        Implements IServiceItemRules

        ''' <summary>
        ''' Public parameterless constructor with no setup of its own; field values are filled by
        ''' DataPortal_Create or DataPortal_Fetch.
        ''' </summary>
        Public Sub New()
        End Sub

#Region " Properties "

        ''' <summary>
        ''' Read-only outside the class: the value comes only from LoadProperty, either as the
        ''' database key on fetch or from GetNextId on create. It also serves as the
        ''' extended-property parent ID.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Id)
        <Obsolete("use Object.ObjectId")>
        Public Overrides ReadOnly Property Id() As Integer Implements Core.ExtendedProperties.IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get

        End Property

        ''' <summary>
        ''' Code is the lookup key for GetServiceItem and is checked for duplicates.
        ''' CanWriteProperty refuses writes to it, so the value loaded at fetch time stays fixed.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Code)
        <RequiredForNew(), RequiredForUpdate(), StringLength(25)> _
        <ImportProperty("@Code", "")> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Description)
        <Required(), StringLength(50), RequiredForNew()> _
        <ImportProperty("@Description", "")> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.ExtendedDescription)
        <StringLength(100)> _
        <ImportProperty("@ExtendedDescription", "")> _
        Public Property ExtendedDescription() As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ExtendedDescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True for new records in DataPortal_Create.
        ''' </summary>
        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o) o.IsActive)
        <RequiredForNew()> _
        <ImportProperty("@IsActive", "")> _
        Public Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.SortCode)
        ''' <summary>
        ''' The FilterBy argument limits the lookup editor to service sort codes, and the
        ''' ValidServiceSortCode rule in AddBusinessRules checks the stored value.
        ''' </summary>
        <ImportProperty("@SortCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSortCodeLookUpEdit", "FilterBy", Enumerations.SortCodeFilterType.Service)> _
        Public Property SortCode() As Integer
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SortCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registered under the name ServiceGroupCode. The group ID also drives the cached
        ''' ServiceGroupDetails lookup and the ValidServiceGroup rule.
        ''' </summary>
        Private Shared ReadOnly _GroupCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.ServiceGroupCode)
        <ImportProperty("@ServiceGroupId", "Calvefen.Vision.WinUI.Controls.RepositoryItemServiceGroupLookUpEdit"), RequiredForNew()> _
        Public Property ServiceGroupCode() As Integer
            Get
                Return GetProperty(_GroupCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_GroupCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' ProductCode and FixedAssetCode are mutually exclusive: ValidateProductFixedAsset rejects
        ''' a record where both are above zero.
        ''' </summary>
        Private Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.ProductCode)
        <ImportProperty("@ProductId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProductLookUpEdit")> _
        Public Property ProductCode() As Integer
            Get
                Return GetProperty(_ProductCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProductCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _FixedAssetCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.FixedAssetCode)
        <ImportProperty("@FixedAssetId", "Calvefen.Vision.WinUI.Controls.RepositoryItemFixedAssetLookupEdit")> _
        Public Property FixedAssetCode() As Integer
            Get
                Return GetProperty(_FixedAssetCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_FixedAssetCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ServiceModelCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.ServiceModelCode)
        <ImportProperty("@ServiceModelId", "Calvefen.Vision.WinUI.Controls.RepositoryItemServiceModelLookupEdit")> _
        Public Property ServiceModelCode() As Integer
            Get
                Return GetProperty(_ServiceModelCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ServiceModelCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomerCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.CustomerCode)
        <ImportProperty("@CustomerId", "Calvefen.Vision.WinUI.Controls.RepositoryItemCustomerLookUpEdit")> _
        Public Property CustomerCode() As Integer
            Get
                Return GetProperty(_CustomerCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CustomerCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Shares the customer lookup editor with CustomerCode but is stored as a separate ID.
        ''' </summary>
        Private Shared ReadOnly _InvoiceCustomerCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.InvoiceCustomerCode)
        <ImportProperty("@InvoiceCustomerId", "Calvefen.Vision.WinUI.Controls.RepositoryItemCustomerLookUpEdit")> _
        Public Property InvoiceCustomerCode() As Integer
            Get
                Return GetProperty(_InvoiceCustomerCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_InvoiceCustomerCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UniqueIdentifierProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.UniqueIdentifier)
        <ImportProperty("@UniqueIdentifier", "")> _
        <StringLength(255)> _
        Public Property UniqueIdentifier() As String
            Get
                Return GetProperty(_UniqueIdentifierProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_UniqueIdentifierProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _OutlookFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.OutlookFolder)
        <ImportProperty("@OutlookFolder", "")> _
        <StringLength(255)> _
        Public Property OutlookFolder() As String
            Get
                Return GetProperty(_OutlookFolderProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_OutlookFolderProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.DocumentFolder)
        <ImportProperty("@DocumentFolder", "")> _
        <StringLength(255)> _
        Public Property DocumentFolder() As String
            Get
                Return GetProperty(_DocumentFolderProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DocumentFolderProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Notes)
        <WarnPossibleTruncation> _
        <StringLength(32767)> _
        <ImportProperty("@Notes", "")> _
        Public Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ContactNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.ContactName)
        <ImportProperty("@ContactName", "")> _
        <StringLength(100)> _
        Public Property ContactName() As String
            Get
                Return GetProperty(_ContactNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ContactNameProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Street)
        <ImportProperty("@Street", "")> _
        <StringLength(255)> _
        Public Property Street() As String
            Get
                Return GetProperty(_StreetProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_StreetProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Suburb)
        <ImportProperty("@Suburb", "")> _
        <StringLength(100)> _
        Public Property Suburb() As String
            Get
                Return GetProperty(_SuburbProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SuburbProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.State)
        <ImportProperty("@State", "")> _
        <StringLength(50)> _
        Public Property State() As String
            Get
                Return GetProperty(_StateProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_StateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.PostCode)
        <ImportProperty("@PostCode", "")> _
        <StringLength(25)> _
        Public Property PostCode() As String
            Get
                Return GetProperty(_PostCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PostCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Country)
        <ImportProperty("@Country", "")> _
        <StringLength(50)> _
        Public Property Country() As String
            Get
                Return GetProperty(_CountryProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CountryProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Telephone)
        <ImportProperty("@Telephone", "")> _
        <StringLength(25)> _
        Public Property Telephone() As String
            Get
                Return GetProperty(_TelephoneProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TelephoneProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Mobile)
        <ImportProperty("@Mobile", "")> _
        <StringLength(25)> _
        Public Property Mobile() As String
            Get
                Return GetProperty(_MobileProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_MobileProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EmailAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.EmailAddress)
        ''' <summary>
        ''' Checked against the shared RegExPatterns.Email pattern as well as the 255-character
        ''' limit.
        ''' </summary>
        <RegularExpression(RegExPatterns.Email)> _
        <ImportProperty("@EmailAddress", "")> _
        <StringLength(255)> _
        Public Property EmailAddress() As String
            Get
                Return GetProperty(_EmailAddressProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_EmailAddressProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Read-only list tied to the ServiceItem object type. It is loaded with parent 0 on create
        ''' and with the fetched Id on fetch.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(o) o.ExtendedProperties)
        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements Core.ExtendedProperties.IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

#End Region

#Region " Properties "
        ''' <summary>
        ''' Resolves the selected group's details from the shared DetailInfoCache by
        ''' ServiceGroupCode on each read, so it follows the current group value. It is private but
        ''' reachable through IServiceItemRules.GroupDetails, the interface the ValidServiceGroup
        ''' rule is registered against.
        ''' </summary>
        Private ReadOnly Property ServiceGroupDetails() As Calvefen.Vision.Platform.Service.ServiceGroupDetailInfo Implements IServiceItemRules.GroupDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Service.ServiceGroupDetailInfo)(Me.ServiceGroupCode)
            End Get
        End Property
#End Region

#Region " Methods "
        ''' <summary>
        ''' Reports Code as not writable and leaves every other property to the base class.
        ''' LoadProperty does not consult this check, so DataPortal_Fetch can still set Code,
        ''' including on the not-found path.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) _
            As Boolean

            If propertyName.Equals(_CodeProperty.Name) Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Base rules are added first. Most rules here use priority 5, and the product/fixed-asset
        ''' check uses 6.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' The sort code and group rules come from the shared CommonRules. The group rule is
            ' typed against IServiceItemRules, so it sees this object through that interface.
            ValidationRules.AddRule(AddressOf CommonRules.ValidServiceSortCode, _
                                    _SortCodeProperty, 5)

            ValidationRules.AddRule(Of IServiceItemRules)(AddressOf CommonRules.ValidServiceGroup, _
                        _GroupCodeProperty, 5)

            With ValidationRules
                ' The same CountryIsRequired method is attached to Country and to the four address
                ' fields, so its result is reported against each of those properties.
                .AddRule(Of ServiceItemImport)(AddressOf CountryIsRequired, _CountryProperty, 5)
                .AddRule(Of ServiceItemImport)(AddressOf CountryIsRequired, _PostCodeProperty, 5)
                .AddRule(Of ServiceItemImport)(AddressOf CountryIsRequired, _StateProperty, 5)
                .AddRule(Of ServiceItemImport)(AddressOf CountryIsRequired, _StreetProperty, 5)
                .AddRule(Of ServiceItemImport)(AddressOf CountryIsRequired, _SuburbProperty, 5)

                ' Each dependency makes a change to Country also re-run the rules of the named
                ' address field. Without it, their CountryIsRequired results would go stale when
                ' only Country is edited.
                .AddDependentProperty(_CountryProperty, _PostCodeProperty)
                .AddDependentProperty(_CountryProperty, _StateProperty)
                .AddDependentProperty(_CountryProperty, _StreetProperty)
                .AddDependentProperty(_CountryProperty, _SuburbProperty)
            End With

            ' Uniqueness check for Code. The arguments give the target table, the column compared
            ' and the key column of [sv].[ServiceItem].
            ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, _
                                    New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[sv].[ServiceItem]", "Code", "ServiceItemId"), 5)

            ' Attached only to ProductCode. The dependency below re-runs it when FixedAssetCode
            ' changes; otherwise, setting the fixed asset after the product would leave the rule
            ' unchecked.
            ValidationRules.AddRule(Of ServiceItemImport)(AddressOf ValidateProductFixedAsset, _
                                                _ProductCodeProperty, 6)

            ValidationRules.AddDependentProperty(_FixedAssetCodeProperty, _ProductCodeProperty)

        End Sub


        ''' <summary>
        ''' Returns False with an error-severity message when both the product and the fixed asset
        ''' are set. For example, ProductCode 12 with FixedAssetCode 3 fails, while 12 with 0
        ''' passes. Zero or a negative value counts as not set.
        ''' </summary>
        Protected Shared Function ValidateProductFixedAsset(target As ServiceItemImport, e As Csla.Validation.RuleArgs) As Boolean
            e.Description = "A Service Item can not have both a Product and a Fixed Assets set"
            e.Severity = Csla.Validation.RuleSeverity.Error

            Return Not (target.ProductCode > 0 AndAlso target.FixedAssetCode > 0)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Fetches by code through the data portal. When no row matches, the result is a new object
        ''' with that code preset, not Nothing or an exception.
        ''' </summary>
        Public Shared Function GetServiceItem(ByVal Code As String) As ServiceItemImport

            Return DataPortal.Fetch(Of ServiceItemImport)(New SingleCriteria(Of ServiceItemImport, String)(Code))

        End Function

        ''' <summary>
        ''' Reads from the [sv].[ServiceItemExport] view and passes the code as a parameter. A
        ''' missing row falls back to DataPortal_Create, loads the requested code and checks rules,
        ''' so the new object's broken rules are known at once.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceItemImport, String))

            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = _
                            String.Format("SELECT * " & _
                            "FROM {0} WHERE {1} = @Code", _
                            "[sv].[ServiceItemExport]", "Code")

                    cmd.Parameters.AddWithValue("@Code", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        If Not dr.Read Then

                            DataPortal_Create()
                            LoadProperty(_CodeProperty, criteria.Value)

                            CheckRules()

                            Exit Sub
                        End If

                        With dr
                            ' Id is loaded first because the extended property list at the end is
                            ' fetched with Me.Id.
                            LoadProperty(_IdProperty, .GetInteger("ServiceItemId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                            LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
                            LoadProperty(_ServiceModelCodeProperty, .GetInteger("ServiceModelId"))
                            LoadProperty(_GroupCodeProperty, .GetInteger("ServiceGroupId"))
                            LoadProperty(_CustomerCodeProperty, .GetInteger("CustomerId"))
                            LoadProperty(_InvoiceCustomerCodeProperty, .GetInteger("InvoiceCustomerId"))
                            LoadProperty(_ProductCodeProperty, .GetInteger("ProductId"))
                            LoadProperty(_FixedAssetCodeProperty, .GetInteger("FixedAssetId"))
                            LoadProperty(_TelephoneProperty, .GetString("Telephone"))
                            LoadProperty(_MobileProperty, .GetString("Mobile"))
                            LoadProperty(_EmailAddressProperty, .GetString("EmailAddress"))
                            LoadProperty(_UniqueIdentifierProperty, .GetString("UniqueIdentifier"))

                            LoadProperty(_NotesProperty, .GetString("Notes"))
                            LoadProperty(_ContactNameProperty, .GetString("ContactName"))
                            LoadProperty(_StreetProperty, .GetString("Street"))
                            LoadProperty(_SuburbProperty, .GetString("Suburb"))
                            LoadProperty(_StateProperty, .GetString("State"))
                            LoadProperty(_PostCodeProperty, .GetString("PostCode"))
                            LoadProperty(_CountryProperty, .GetString("Country"))
                            ' Loaded last, after Id, so the list is keyed by this item's database
                            ' ID.
                            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("ServiceItem", Me.Id))
                        End With
                    End Using
                End Using
            End Using

        End Sub


        ''' <summary>
        ''' Prepares a new record: it assigns the next ID from GetNextId, defaults IsActive to True
        ''' and loads an extended property list with parent 0. Calling MarkNew after the base create
        ''' makes the object report IsNew, which GetScripts uses to choose the insert path.
        ''' </summary>
        Private Overloads Sub DataPortal_Create()

            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_IsActiveProperty, True)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("ServiceItem", 0))

            MyBase.DataPortal_Create()

            MarkNew()

        End Sub

#End Region

        ''' <summary>
        ''' These explicit IServiceItemRules members forward to the public Id and IsActive, so rules
        ''' typed against the interface read the same stored values.
        ''' </summary>
        Private ReadOnly Property Id1 As Integer Implements IServiceItemRules.Id
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property IsActive1 As Boolean Implements IServiceItemRules.IsActive
            Get
                Return Me.IsActive
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Import driver for service items. It supplies the object type name and builds the SQL batches
    ''' that save the previewed ServiceItemImport records.
    ''' </summary>
    <Serializable()>
    Public Class ServiceItemImportBase
        Inherits CalvefenImportBase(Of ServiceItemImportList, ServiceItemImport)

        ''' <summary>
        ''' The same ServiceItem literal also appears in the change log, cache refresh and extended
        ''' property calls.
        ''' </summary>
        Public Overrides ReadOnly Property UpdateObjectType() As String
            Get
                Return "ServiceItem"
            End Get
        End Property

        ''' <summary>
        ''' Returns one SQL batch per savable record plus a final cache refresh. For example, three
        ''' preview records of which two are savable yield three strings: two record batches and the
        ''' cache script. An empty list yields only the cache script.
        ''' </summary>
        Public Overrides Function GetScripts() As List(Of String)
            Dim scripts As New List(Of String)
            ' |COLUMNS| is a placeholder, replaced per record with the mapped column values. The
            ' procedure returns the new key through @Id OUTPUT, and later statements in the same
            ' batch use it.
            Dim insertScript As String = String.Format("EXEC {0} @ServiceItemId = @Id OUTPUT, |COLUMNS|", _
                                                        "[sv].[ImportServiceItem]")
            ' Passes @Id twice with 'U' to the change log procedure. It runs only on the update
            ' path, after the merge.
            Dim updateLogScript As String = String.Format("EXEC {0} 'sv', 'ServiceItem', @Id, @Id, 'U'", _
                                                        "[admin].[changeLogMassUpdate]")
            ' The validate and merge calls take the same constant arguments and differ only in the
            ' procedure name. On the update path they come immediately before and after the column
            ' update.
            Dim validateScript As String = String.Format("EXEC {0} 
                                                    '{1}', 
                                                    '{2}', 
                                                    '{3}', @Id", _
                                                    "[core].[validateReconciliationLog]", _
                                                    "Vision453609U", _
                                                    "[sv].[ServiceItem]", _
                                                    "ServiceItemId")

            Dim mergeScript As String = String.Format("EXEC {0} 
                                                 '{1}', 
                                                 '{2}', 
                                                 '{3}', 
                                                 @Id", _
                                                 "[core].[mergeReconciliationLog]", _
                                                 "Vision453609U", _
                                                 "[sv].[ServiceItem]", _
                                                 "ServiceItemId")
            ' Built once and appended after the loop, so the cache refresh runs once, after every
            ' record batch.
            Dim cacheUpdateScript = String.Format("EXEC {0} 'ServiceItem'", "[core].[updateCache]")

            ' Iterates the preview list in order, so the batches follow record order.
            For Each record As ServiceItemImport In DirectCast(_previewData, ServiceItemImportList)

                ' Records that fail IsSavable, being invalid or unchanged, get no batch but still
                ' advance the progress callback below.
                If record.IsSavable Then

                    Dim scriptText As String
                    Dim sb As New Text.StringBuilder
                    ' Each batch wraps its statements in BEGIN/END with its own transaction and a
                    ' local @Id. One record's statements therefore commit together, independently
                    ' of other records' batches.
                    sb.AppendLine("BEGIN")
                    sb.AppendLine("BEGIN TRAN")
                    sb.AppendLine("DECLARE @Id AS INTEGER")

                    ' New records insert through the import procedure and then write extended
                    ' properties using the @Id it returned.
                    If record.IsNew Then
                        scriptText = insertScript.Replace("|COLUMNS|", BuildInsertString(Me.Mappings, record, "@CreatedBy", "@ApplicationKey"))
                        sb.AppendLine(scriptText)
                        sb.AppendLine(BuildExtendedPropertyUpdate(Me.Mappings, record))
                    Else
                        ' Existing records set @Id from the fetched ServiceItemId. They then run
                        ' validate, the mapped update stamping LastModifiedBy and LastModifiedOn,
                        ' merge, extended properties and the change log, in that order. The update
                        ' uses only the selected mappings, while the insert and extended property
                        ' calls take the full Mappings object.
                        sb.AppendLine(String.Format("SELECT @Id = {0}", record.Id))
                        sb.AppendLine(validateScript)
                        sb.AppendLine(BuildUpdateString(Me.Mappings.SelectedMappings, record, "[sv].[ServiceItem]", "ServiceItemId", "@Id", "LastModifiedBy", "LastModifiedOn"))
                        sb.AppendLine(mergeScript)
                        sb.AppendLine(BuildExtendedPropertyUpdate(Me.Mappings, record))
                        sb.AppendLine(updateLogScript)
                    End If

                    sb.AppendLine("COMMIT TRAN")
                    sb.AppendLine("END")
                    scripts.Add(sb.ToString)

                End If

                ' When a progress callback is set, it fires once per preview record, savable or
                ' not.
                If Not UIUpdateMethod Is Nothing Then
                    UIUpdateMethod.Invoke()
                End If

            Next

            scripts.Add(cacheUpdateScript)
            Return scripts
        End Function


        ''' <summary>
        ''' Re-runs rules in the OnUpdate state for each item that is savable at the start. ToList
        ''' fixes that set before any check runs, so items that become unsavable during checking are
        ''' still visited and none are added.
        ''' </summary>
        Public Overrides Sub DoCheckRulesWithLocking()
            For Each item In GetPreviewData.Where(Function(obj) obj.IsSavable).ToList

                ' The callback fires before each item's check, once per item in the snapshot.
                If Not Me.UIUpdateMethod Is Nothing Then
                    UIUpdateMethod.Invoke()
                End If

                item.CheckRules(Validation.ValidationRuleState.OnUpdate)
            Next
        End Sub

    End Class

End Namespace
