' Holds one e-mail recipient that is either a free address or a contact linked to a single
' customer or supplier, and a list that loads every such contact from the database. EmailContact
' objects are built in three ways: from a bare address, copied from an ActivityContact, or read
' from a data reader row by EmailContactList. For contacts that are not stored, validation rules
' look up the linked customer or supplier, reject invalid or inactive ones, and then refresh Code
' and Description from it. EmailContactList keeps the time of its last load, and RefreshList
' reloads only when cached customer or supplier data has changed or been deleted since then.
Imports System.ComponentModel
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.ContactManagement.Transaction
Imports System.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Licensing
Imports System.Reflection
Namespace Common
<Serializable()> _
Public NotInheritable Class EmailContact
    Inherits BusinessBase(Of EmailContact)
    Implements IDisposable

#Region "Business Properties"


    ''' <summary>
    ''' Integer ids use 0 (Nothing) to mean no customer is linked, and PartyType, CanWriteProperty
    ''' and the rules all test for that value.
    ''' </summary>
    Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of Integer) = _
     RegisterProperty(Of Integer)(Function(c) c.CustomerId)
    ''' <summary>
    ''' Gets and sets the Customer Id value of the EmailContact
    ''' </summary>
    Public Property CustomerId() As Integer
        Get
            Return GetProperty(_CustomerIdProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_CustomerIdProperty, value)
        End Set
    End Property

    Shared ReadOnly _SupplierIdProperty As PropertyInfo(Of Integer) = _
     RegisterProperty(Of Integer)(Function(c) c.SupplierId)
    ''' <summary>
    ''' Gets and sets the Supplier Id value of the EmailContact
    ''' </summary>
    Public Property SupplierId() As Integer
        Get
            Return GetProperty(_SupplierIdProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SupplierIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Code and Description are read-only to callers; they are set only by loading or by
    ''' UpdateCodeDescription from the linked party.
    ''' </summary>
    Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
     RegisterProperty(Of String)(Function(c) c.Code)
    ''' <summary>
    ''' Gets the Code value of the EmailContact
    ''' </summary>
    Public ReadOnly Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property

    Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
     RegisterProperty(Of String)(Function(c) c.Description)
    ''' <summary>
    ''' Gets the Description value of the EmailContact
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Shared ReadOnly _EmailAddressProperty As PropertyInfo(Of String) = _
     RegisterProperty(Of String)(Function(c) c.EmailAddress)
    ''' <summary>
    ''' Gets and sets the EmailAddress value of the EmailContact
    ''' </summary>
    <StringLength(100), RegularExpression(RegExPatterns.Email)> _
    Public Property EmailAddress() As String
        Get
            Return GetProperty(_EmailAddressProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_EmailAddressProperty, value)
        End Set
    End Property



    Shared ReadOnly _PositionProperty As PropertyInfo(Of String) = _
     RegisterProperty(Of String)(Function(c) c.Position)
    ''' <summary>
    ''' Gets and sets the Position value of the EmailContact
    ''' </summary>
    <StringLength(25)> _
    Public Property Position() As String
        Get
            Return GetProperty(_PositionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_PositionProperty, value)
        End Set
    End Property

    Shared ReadOnly _ContactNameProperty As PropertyInfo(Of String) = _
     RegisterProperty(Of String)(Function(c) c.ContactName)
    ''' <summary>
    ''' Gets and sets the ContactName value of the EmailContact
    ''' </summary>
    <StringLength(110)> _
    Public Property ContactName() As String
        Get
            Return GetProperty(_ContactNameProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_ContactNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Customer wins over Supplier. CanWriteProperty normally keeps both ids from being set
    ''' together, but a loaded row could carry both. Returns no value when both ids are 0.
    ''' </summary>
    Public ReadOnly Property PartyType() As PartyType?
        Get
            If CustomerId <> Nothing Then
                Return Enumerations.PartyType.Customer
            ElseIf SupplierId <> Nothing Then
                Return Enumerations.PartyType.Supplier
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Picks the first available label. With no Code and no name it shows the address. With Code
    ''' "C01", Description "Acme" and no name it shows "C01 (Acme)". Any contact name wins outright.
    ''' </summary>
    Public ReadOnly Property PrimaryDisplay() As String
        Get
            If String.IsNullOrEmpty(Code) AndAlso String.IsNullOrEmpty(ContactName) Then
                Return EmailAddress
            ElseIf String.IsNullOrEmpty(ContactName) Then
                Return String.Format("{0} ({1})", Code, Description)
            Else
                Return ContactName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Empty unless both a party code and a contact name exist, so the party label is shown only
    ''' alongside a named person.
    ''' </summary>
    Public ReadOnly Property PartyDisplay() As String
        Get
            If String.IsNullOrEmpty(Code) OrElse String.IsNullOrEmpty(ContactName) Then
                Return String.Empty
            Else
                Return String.Format("{0} ({1})", Code, Description)
            End If
        End Get
    End Property

    Shared ReadOnly _IsStoredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsStored)
    Public ReadOnly Property IsStored As Boolean
        Get
            Return GetProperty(_IsStoredProperty)
        End Get
    End Property
    ''' <summary>
    ''' Cached lookup of the linked customer, used only by the validation rules below.
    ''' </summary>
    Shared ReadOnly _CustomerDetailsProperty As PropertyInfo(Of CustomerDetailInfo) = RegisterProperty(Of CustomerDetailInfo)(Function(c) c.CustomerDetails)
    Private ReadOnly Property CustomerDetails As CustomerDetailInfo
        Get
            ' Reloads when nothing is cached yet or the cached record belongs to an older id. For
            ' example, if CustomerId changes from 5 to 7, the cached Id 5 no longer matches and
            ' customer 7 is fetched.
            If ((Not FieldManager.FieldExists(_CustomerDetailsProperty)) OrElse (ReadProperty(_CustomerDetailsProperty).Id <> CustomerId)) Then
                LoadProperty(_CustomerDetailsProperty, CustomerDetailInfo.GetObject(CustomerId))
            End If
            Return GetProperty(_CustomerDetailsProperty)
        End Get
    End Property

    ''' <summary>
    ''' Same lazy cache as CustomerDetails, keyed on SupplierId.
    ''' </summary>
    Shared ReadOnly _SupplierDetailsProperty As PropertyInfo(Of SupplierDetailInfo) = RegisterProperty(Of SupplierDetailInfo)(Function(c) c.SupplierDetails)
    Private ReadOnly Property SupplierDetails As SupplierDetailInfo
        Get
            If ((Not FieldManager.FieldExists(_SupplierDetailsProperty)) OrElse (ReadProperty(_SupplierDetailsProperty).Id <> SupplierId)) Then
                LoadProperty(_SupplierDetailsProperty, SupplierDetailInfo.GetObject(SupplierId))
            End If
            Return GetProperty(_SupplierDetailsProperty)
        End Get
    End Property
#End Region

#Region "Validation"

    Public Overrides Function ToString() As String
        ' The order of tests matters because each later branch assumes the earlier ones failed. A
        ' bare address with no party gives "x@y". A party without code or name gives "<x@y>". A
        ' name only gives "Name <x@y>".
        If String.IsNullOrEmpty(Code) AndAlso String.IsNullOrEmpty(ContactName) AndAlso Not PartyType.HasValue Then
            Return String.Format("{0}", EmailAddress)
        ElseIf String.IsNullOrEmpty(Code) AndAlso String.IsNullOrEmpty(ContactName) Then
            Return String.Format("<{0}>", EmailAddress)
        ElseIf String.IsNullOrEmpty(Code) Then
            Return String.Format("{0} <{1}>", ContactName, EmailAddress)
        ElseIf String.IsNullOrEmpty(ContactName) Then
            ' When PartyType is Customer or has no value, a Chr(0) character is appended after the
            ' address; suppliers get nothing appended.
            Return String.Format("{0} ({1}) <{2}>{3}", Code, Description, EmailAddress, If(If(PartyType, Enumerations.PartyType.Customer) = Enumerations.PartyType.Customer, Chr(0), String.Empty))
        Else
            Return String.Format("{0} ({1}) - {2} <{3}>{4}", Code, Description, ContactName, EmailAddress, If(If(PartyType, Enumerations.PartyType.Customer) = Enumerations.PartyType.Customer, Chr(0), String.Empty))
        End If
    End Function

    ''' <summary>
    ''' Same cases as ToString but without the address once a code or name exists, and without any
    ''' trailing character.
    ''' </summary>
    Public Function GetShortDisplayText() As String
        If String.IsNullOrEmpty(Code) AndAlso String.IsNullOrEmpty(ContactName) Then
            Return String.Format("<{0}>", EmailAddress)
        ElseIf String.IsNullOrEmpty(Code) Then
            Return String.Format("{0}", ContactName)
        ElseIf String.IsNullOrEmpty(ContactName) Then
            Return String.Format("{0} ({1})", Code, Description)
        Else
            Return String.Format("{0} ({1}) - {2}", Code, Description, ContactName)
        End If
    End Function

    ''' <summary>
    ''' A party can be attached only while the contact is not stored, and only if the other party id
    ''' is still 0. This keeps a contact linked to at most one customer or supplier.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        If propertyName.Equals(_CustomerIdProperty.Name) Then
            Return (Not IsStored) AndAlso SupplierId = Nothing
        ElseIf propertyName.Equals(_SupplierIdProperty.Name) Then
            Return (Not IsStored) AndAlso CustomerId = Nothing
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If
    End Function

    ''' <summary>
    ''' The validation rules run at the default priority. UpdateCodeDescription is registered with
    ''' priority 1 so it is ordered after them on the same property.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ValidationRules.AddRule(AddressOf ValidateCustomer, _CustomerIdProperty)
        ValidationRules.AddRule(AddressOf ValidateSupplier, _SupplierIdProperty)

        ValidationRules.AddRule(AddressOf UpdateCodeDescription, _CustomerIdProperty, 1)
        ValidationRules.AddRule(AddressOf UpdateCodeDescription, _SupplierIdProperty, 1)

    End Sub

    ''' <summary>
    ''' Stored contacts and contacts with no customer always pass. Otherwise the customer record
    ''' must be valid and active, and the cached details are fetched here if needed.
    ''' </summary>
    Private Shared Function ValidateCustomer(target As EmailContact, e As Csla.Validation.RuleArgs) As Boolean
        If target.IsStored OrElse target.CustomerId = Nothing Then Return True
        If Not target.CustomerDetails.IsValid Then
            e.Description = "Customer is not valid"
            Return False
        End If
        If Not target.CustomerDetails.Active Then
            e.Description = "Customer is not active"
            Return False
        End If
        Return True
    End Function

    Private Shared Function ValidateSupplier(target As EmailContact, e As Csla.Validation.RuleArgs) As Boolean
        If target.IsStored OrElse target.SupplierId = Nothing Then Return True
        If Not target.SupplierDetails.IsValid Then
            e.Description = "Supplier is not valid"
            Return False
        End If
        If Not target.SupplierDetails.Active Then
            e.Description = "Supplier is not active"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' LoadProperty writes Code and Description directly, so changing an id refreshes them without
    ''' going through the setters. Clearing both ids empties them. Stored contacts keep their loaded
    ''' values.
    ''' </summary>
    Private Shared Function UpdateCodeDescription(target As EmailContact, e As Csla.Validation.RuleArgs) As Boolean
        If target.IsStored Then Return True


        If target.CustomerId = Nothing AndAlso target.SupplierId = Nothing Then
            target.LoadProperty(_CodeProperty, String.Empty)
            target.LoadProperty(_DescriptionProperty, String.Empty)
        ElseIf target.CustomerId = Nothing Then
            target.LoadProperty(_CodeProperty, target.SupplierDetails.Code)
            target.LoadProperty(_DescriptionProperty, target.SupplierDetails.Name)
        Else
            target.LoadProperty(_CodeProperty, target.CustomerDetails.Code)
            target.LoadProperty(_DescriptionProperty, target.CustomerDetails.Name)
        End If
        Return True
    End Function

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Creates a child contact that has only an address and no party. It is marked as not stored,
    ''' so the rules and CanWriteProperty treat it as editable.
    ''' </summary>
    Public Shared Function NewObject(EmailAddress As String) As EmailContact
        Return DataPortal.CreateChild(Of EmailContact)(EmailAddress)
    End Function
    Public Shared Function NewObject(contact As ActivityContact) As EmailContact
        Return DataPortal.CreateChild(Of EmailContact)(contact)
    End Function

    Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As EmailContact
        Return DataPortal.FetchChild(Of EmailContact)(edr)
    End Function

    Private Sub Child_Create(EmailAddress As String)
        LoadProperty(_EmailAddressProperty, EmailAddress)
        LoadProperty(_IsStoredProperty, False)

        MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Copies every field, including IsStored, so a contact that came from a stored record stays
    ''' locked against party changes.
    ''' </summary>
    Private Sub Child_Create(contact As ActivityContact)

        With contact
            LoadProperty(_SupplierIdProperty, .SupplierId)
            LoadProperty(_CustomerIdProperty, .CustomerId)
            LoadProperty(_CodeProperty, .Code)
            LoadProperty(_DescriptionProperty, .Description)
            LoadProperty(_ContactNameProperty, .ContactName)
            LoadProperty(_EmailAddressProperty, .EmailAddress)
            LoadProperty(_PositionProperty, .Position)
            LoadProperty(_IsStoredProperty, .IsStored)

        End With

        MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' The "Name" column fills Description. Every fetched row is flagged as stored, which turns off
    ''' the party rules and the id setters for it.
    ''' </summary>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
        With edr
            LoadProperty(_SupplierIdProperty, .GetInteger("SupplierId"))
            LoadProperty(_CustomerIdProperty, .GetInteger("CustomerId"))
            LoadProperty(_CodeProperty, .GetString("Code"))
            LoadProperty(_DescriptionProperty, .GetString("Name"))
            LoadProperty(_ContactNameProperty, .GetString("ContactName"))
            LoadProperty(_EmailAddressProperty, .GetString("EmailAddress"))
            LoadProperty(_PositionProperty, .GetString("Position"))
            LoadProperty(_IsStoredProperty, True)
        End With
    End Sub

#End Region
#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region
#End Region


End Class


<Serializable()>
Public NotInheritable Class EmailContactList
    Inherits BusinessListBase(Of EmailContactList, EmailContact)

#Region "Properties"

    Private _LastRetrievedOn As DateTime
    Private ReadOnly Property LastRetrievedOn As DateTime
        Get
            Return _LastRetrievedOn
        End Get
    End Property
#End Region


#Region "Factory Methods"

    Public Shared Function GetList() As EmailContactList
        Return DataPortal.Fetch(Of EmailContactList)()
    End Function

    ''' <summary>
    ''' Callers must use the returned object. If any Customer or Supplier cache entry was modified
    ''' or deleted at or after the last load, a new list is fetched and returned. Otherwise the
    ''' timestamp moves forward and this same instance comes back.
    ''' </summary>
    Public Function RefreshList() As EmailContactList

        If _
            ScalarCommand.RecordExists(
                                String.Format("SELECT NULL FROM {0} WHERE {1} IN ('Customer','Supplier') AND {2} >= @LastRetrievedOn",
                                              "[core].[Cache]", "CacheKey", "LastModifiedOn"), "@LastRetrievedOn", LastRetrievedOn) OrElse
            ScalarCommand.RecordExists(
                                 String.Format("SELECT NULL FROM {0} WHERE {1} IN ('Customer','Supplier') AND {2} >= @LastRetrievedOn",
                                               "[core].[CacheDeleted]", "CacheKey",
                                            "DeletedOn"), "@LastRetrievedOn", LastRetrievedOn) Then
            Return DataPortal.Fetch(Of EmailContactList)()
        Else
            _LastRetrievedOn = Now()
            Return Me
        End If
    End Function

#End Region

#Region "Data Access"

    Private Sub DataPortal_Fetch()

        ' The timestamp is taken before the query runs. Because RefreshList compares with >=, rows
        ' changed while this fetch is running are caught on the next refresh.
        _LastRetrievedOn = Now()
        ' List-changed events are turned off while rows are added one by one, then turned back on
        ' after the reader is closed.
        RaiseListChangedEvents = False
        Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cm].[getEmailContactList]"
                ' License rights decide whether customer and supplier contacts are included in the
                ' result.
                cmd.Parameters.AddWithValue("@IncludeCustomers", LicenseRights.ModuleRights.HasDebtorLedgerMaintenance)
                cmd.Parameters.AddWithValue("@IncludeSuppliers", LicenseRights.ModuleRights.HasCreditorLedgerMaintenance)

                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While edr.Read
                        Me.Add(EmailContact.GetObject(edr))
                    Loop
                End Using
            End Using
        End Using

        RaiseListChangedEvents = True

    End Sub

#End Region
End Class
End Namespace
