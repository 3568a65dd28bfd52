' A read-only CSLA child object that holds one flattened service item row for export. The row
' covers the item's own codes, its product, fixed asset, model, group and sort code, its customer
' and invoice customer, folders, notes, an active flag, and contact and address details. GetObject
' hands a reader already positioned on a row to the data portal, which runs Child_Fetch to copy
' each column into a registered managed property. The public getters only read those values back,
' and there are no setters, so values are fixed once fetched. After the columns load, a
' custom-fields child is fetched with the loaded Id and the same reader, but only when the
' extended-property list allows access; otherwise ExtendedProperties stays Nothing.
Imports Csla

Namespace Export
''' <summary>
''' Component-model property descriptors for this class come from the generic provider in Core,
''' parameterised by this type. Any grid or export that lists properties through descriptors sees
''' whatever that provider exposes.
''' </summary>
<System.ComponentModel.TypeDescriptionProvider(GetType(Core.CalvefenTypeDescriptionProvider(Of ServiceItemExportInfo)))>
Public Class ServiceItemExportInfo
    Inherits Core.CalvefenReadOnlyBase(Of ServiceItemExportInfo)
    Implements Common.Enquiry.IExtendedPropertyInfoList

    ''' <summary>
    ''' Each shared PropertyInfo is registered once per type, with a lambda that names its public
    ''' property. It is the key used both by LoadProperty in Child_Fetch and by ReadProperty in the
    ''' getter. Adding a column therefore takes three matching edits: register it here, load it in
    ''' Child_Fetch and expose it through a getter.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
    Private Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCode)
    Private Shared ReadOnly _ProductDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductDescription)
    Private Shared ReadOnly _FixedAssetCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FixedAssetCode)
    Private Shared ReadOnly _FixedAssetDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FixedAssetDescription)
    Private Shared ReadOnly _ServiceModelCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceModelCode)
    Private Shared ReadOnly _ServiceModelDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceModelDescription)
    Private Shared ReadOnly _ServiceGroupCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceGroupCode)
    Private Shared ReadOnly _ServiceGroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceGroupDescription)
    Private Shared ReadOnly _sortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
    Private Shared ReadOnly _sortCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeDescription)
    Private Shared ReadOnly _CustomerCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerCode)
    Private Shared ReadOnly _CustomerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerName)
    Private Shared ReadOnly _InvoiceCustomerCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.InvoiceCustomerCode)
    Private Shared ReadOnly _InvoiceCustomerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.InvoiceCustomerName)
    Private Shared ReadOnly _UniqueIdentifierProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UniqueIdentifier)
    Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
    Private Shared ReadOnly _OutlookFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OutlookFolder)
    ''' <summary>
    ''' IsActive is the one Boolean field besides the Integer Id, so Child_Fetch loads it with
    ''' GetBoolean; every other field is loaded with GetString.
    ''' </summary>
    Private Shared ReadOnly _isActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
    Private Shared ReadOnly _ContactNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ContactName)
    Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Street)
    Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suburb)
    Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.State)
    Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostCode)
    Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Country)
    Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone)
    Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mobile)
    Private Shared ReadOnly _EmailAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.EmailAddress)

    ''' <summary>
    ''' This is a plain instance field, not a registered managed property, so it is not part of the
    ''' values read through ReadProperty. It is assigned only in Child_Fetch and stays Nothing when
    ''' the access check there fails.
    ''' </summary>
    Private _extendedPropertiesProperty As Common.Enquiry.CustomFields(Of Service.ServiceItemInfo)

#Region " Business Properties "

    ''' <summary>
    ''' Overrides the base class Id with the value loaded from the ServiceItemId column. Child_Fetch
    ''' also passes this value as the key for fetching the custom fields.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return ReadProperty(_IdProperty)
        End Get
    End Property

    Public ReadOnly Property Code() As String
        Get
            Return ReadProperty(_CodeProperty)
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return ReadProperty(_DescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property ExtendedDescription() As String
        Get
            Return ReadProperty(_ExtendedDescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property ProductCode() As String
        Get
            Return ReadProperty(_ProductCodeProperty)
        End Get
    End Property

    Public ReadOnly Property ProductDescription() As String
        Get
            Return ReadProperty(_ProductDescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property FixedAssetCode() As String
        Get
            Return ReadProperty(_FixedAssetCodeProperty)
        End Get
    End Property

    Public ReadOnly Property FixedAssetDescription() As String
        Get
            Return ReadProperty(_FixedAssetDescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property ServiceModelCode() As String
        Get
            Return ReadProperty(_ServiceModelCodeProperty)
        End Get
    End Property

    Public ReadOnly Property ServiceModelDescription() As String
        Get
            Return ReadProperty(_ServiceModelDescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property ServiceGroupCode() As String
        Get
            Return ReadProperty(_ServiceGroupCodeProperty)
        End Get
    End Property

    Public ReadOnly Property ServiceGroupDescription() As String
        Get
            Return ReadProperty(_ServiceGroupDescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property SortCode() As String
        Get
            Return ReadProperty(_sortCodeProperty)
        End Get
    End Property

    Public ReadOnly Property SortCodeDescription() As String
        Get
            Return ReadProperty(_sortCodeDescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property CustomerCode() As String
        Get
            Return ReadProperty(_CustomerCodeProperty)
        End Get
    End Property

    Public ReadOnly Property CustomerName() As String
        Get
            Return ReadProperty(_CustomerNameProperty)
        End Get
    End Property

    Public ReadOnly Property InvoiceCustomerCode() As String
        Get
            Return ReadProperty(_InvoiceCustomerCodeProperty)
        End Get
    End Property

    Public ReadOnly Property InvoiceCustomerName() As String
        Get
            Return ReadProperty(_InvoiceCustomerNameProperty)
        End Get
    End Property

    Public ReadOnly Property UniqueIdentifier() As String
        Get
            Return ReadProperty(_UniqueIdentifierProperty)
        End Get
    End Property

    Public ReadOnly Property DocumentFolder() As String
        Get
            Return ReadProperty(_DocumentFolderProperty)
        End Get
    End Property

    Public ReadOnly Property OutlookFolder() As String
        Get
            Return ReadProperty(_OutlookFolderProperty)
        End Get
    End Property

    Public ReadOnly Property IsActive() As Boolean
        Get
            Return ReadProperty(_isActiveProperty)
        End Get
    End Property

    Public ReadOnly Property Notes() As String
        Get
            Return ReadProperty(_NotesProperty)
        End Get
    End Property

    Public ReadOnly Property ContactName() As String
        Get
            Return ReadProperty(_ContactNameProperty)
        End Get
    End Property

    Public ReadOnly Property Street() As String
        Get
            Return ReadProperty(_StreetProperty)
        End Get
    End Property

    Public ReadOnly Property Suburb() As String
        Get
            Return ReadProperty(_SuburbProperty)
        End Get
    End Property

    Public ReadOnly Property State() As String
        Get
            Return ReadProperty(_StateProperty)
        End Get
    End Property

    Public ReadOnly Property PostCode() As String
        Get
            Return ReadProperty(_PostCodeProperty)
        End Get
    End Property

    Public ReadOnly Property Country() As String
        Get
            Return ReadProperty(_CountryProperty)
        End Get
    End Property

    Public ReadOnly Property Telephone() As String
        Get
            Return ReadProperty(_TelephoneProperty)
        End Get
    End Property

    Public ReadOnly Property Mobile() As String
        Get
            Return ReadProperty(_MobileProperty)
        End Get
    End Property

    Public ReadOnly Property EmailAddress() As String
        Get
            Return ReadProperty(_EmailAddressProperty)
        End Get
    End Property

    ''' <summary>
    ''' The attribute tags this property with "ServiceItem". The getter returns the field typed as
    ''' ICustomFields and can return Nothing, because the field is left unset when the caller had no
    ''' access at fetch time. Consumers must handle that case.
    ''' </summary>
    <Core.ExtendedProperties.ExtendedPropertyObject("ServiceItem")>
    Public ReadOnly Property ExtendedProperties As Common.Enquiry.ICustomFields Implements Common.Enquiry.IExtendedPropertyInfoList.ExtendedProperties
        Get
            Return _extendedPropertiesProperty
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The data portal creates instances through this parameterless constructor before it calls
    ''' Child_Fetch; the constructor itself sets nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The Friend scope limits callers to this assembly. The caller supplies a reader already on
    ''' the wanted row and remains responsible for advancing and closing it. FetchChild builds a new
    ''' instance and passes dr on to Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(dr As Core.Data.ExtendedSafeDataReader) As ServiceItemExportInfo
        Return DataPortal.FetchChild(Of ServiceItemExportInfo)(dr)
    End Function

    ''' <summary>
    ''' Private and never called directly: the data portal invokes it by name during FetchChild. It
    ''' reads only the current row of edr, by column name, so the order of the LoadProperty calls
    ''' does not matter to the reader.
    ''' </summary>
    Private Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)
        With edr
            ' The column is named ServiceItemId while the property is Id. Renaming the column in
            ' the query means changing this string, or the fetch fails.
            LoadProperty(_IdProperty, .GetInteger("ServiceItemId"))
            LoadProperty(_CodeProperty, .GetString("Code"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
            LoadProperty(_ProductCodeProperty, .GetString("ProductCode"))
            LoadProperty(_ProductDescriptionProperty, .GetString("ProductDescription"))
            LoadProperty(_FixedAssetCodeProperty, .GetString("FixedAssetCode"))
            LoadProperty(_FixedAssetDescriptionProperty, .GetString("FixedAssetDescription"))
            LoadProperty(_ServiceModelCodeProperty, .GetString("ServiceModelCode"))
            LoadProperty(_ServiceModelDescriptionProperty, .GetString("ServiceModelDescription"))
            LoadProperty(_ServiceGroupCodeProperty, .GetString("ServiceGroupCode"))
            LoadProperty(_ServiceGroupDescriptionProperty, .GetString("ServiceGroupDescription"))
            LoadProperty(_sortCodeProperty, .GetString("SortCode"))
            LoadProperty(_sortCodeDescriptionProperty, .GetString("SortCodeDescription"))
            LoadProperty(_CustomerCodeProperty, .GetString("CustomerCode"))
            LoadProperty(_CustomerNameProperty, .GetString("CustomerName"))
            LoadProperty(_InvoiceCustomerCodeProperty, .GetString("InvoiceCustomerCode"))
            LoadProperty(_InvoiceCustomerNameProperty, .GetString("InvoiceCustomerName"))
            LoadProperty(_UniqueIdentifierProperty, .GetString("UniqueIdentifier"))
            LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
            LoadProperty(_OutlookFolderProperty, .GetString("OutlookFolder"))
            LoadProperty(_NotesProperty, .GetString("Notes"))
            ' Here the IsActive column goes through GetBoolean into the Boolean property. Calling
            ' GetString on it would not match the PropertyInfo(Of Boolean) type.
            LoadProperty(_isActiveProperty, .GetBoolean("IsActive"))
            LoadProperty(_ContactNameProperty, .GetString("ContactName"))
            LoadProperty(_StreetProperty, .GetString("Street"))
            LoadProperty(_SuburbProperty, .GetString("Suburb"))
            LoadProperty(_StateProperty, .GetString("State"))
            LoadProperty(_PostCodeProperty, .GetString("PostCode"))
            LoadProperty(_CountryProperty, .GetString("Country"))
            LoadProperty(_TelephoneProperty, .GetString("Telephone"))
            LoadProperty(_MobileProperty, .GetString("Mobile"))
            LoadProperty(_EmailAddressProperty, .GetString("EmailAddress"))

            ' The access check runs once per object, at fetch time. Objects fetched under
            ' different rights can therefore differ in whether ExtendedProperties is filled, even
            ' when they come from the same row.
            If Service.Enquiry.ExtendedPropertyInfoList.CanAccess() Then
                ' Uses Me.Id, so this must stay after the Id load above. Moving it earlier would
                ' key the custom fields with 0. The same reader, still on this row, is handed to
                ' the custom-fields child.
                _extendedPropertiesProperty = DataPortal.FetchChild(Of Common.Enquiry.CustomFields(Of Service.ServiceItemInfo))(Me.Id, edr)
            End If
        End With

    End Sub

End Class
End Namespace
