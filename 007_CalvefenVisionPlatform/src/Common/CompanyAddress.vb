' Models one of a company's addresses in two forms, an editable child that can be validated and
' saved and a read-only copy for display, each tied to an address type of physical, postal or
' delivery. Both are filled from a data reader that the caller has already moved onto a row. The
' address type chooses which set of prefixed columns in that row is read, so one company row can
' supply all three addresses. The editable form validates its fields through shared address rules,
' sends every save through a single stored procedure call, and refuses to be deleted. The
' read-only form copies the same columns into plain fields that never change after construction.
Imports Csla

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Company Address
    ''' </summary>
    ''' <hidden>True</hidden>
<Serializable()> _
Public Class CompanyAddress
    Inherits CalvefenGeneralBusinessBase(Of CompanyAddress)
    Implements IAddress

#Region " Business Methods "

#Region " State Fields "

    ''' <summary>
    ''' Id is never read from a key column: create and fetch both load it with the integer value of
    ''' the address type. A company's addresses are therefore told apart only by their type.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
    Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Street)
    Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Suburb)
    Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.State)
    Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PostCode)
    Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Country)
    ''' <summary>
    ''' AddressType has no public setter. It is fixed by LoadProperty when the object is created or
    ''' fetched, so the columns an object reads and the type it saves always match.
    ''' </summary>
    Private Shared ReadOnly _AddressTypeProperty As PropertyInfo(Of AddressType) = RegisterProperty(Of AddressType)(Function(p) p.AddressType)

#End Region

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the company's address.
    ''' </summary>
    ''' <hidden>True</hidden>
    <Validation.StringLength(255)> _
    Public Property Street() As String Implements IAddress.Street
        Get
            Return GetProperty(_StreetProperty)
        End Get
        Set(ByVal Value As String)
            ' SetProperty checks authorization and runs the rules registered for Street. Because
            ' the other fields are linked to Street in AddBusinessRules, editing any of them runs
            ' the Street rules again.
            SetProperty(_StreetProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the company's suburb.
    ''' </summary>
    ''' <hidden>True</hidden>
    <Validation.StringLength(100)> _
    Public Property Suburb() As String Implements IAddress.Suburb
        Get
            Return GetProperty(_SuburbProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_SuburbProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the company's state.
    ''' </summary>
    ''' <hidden>True</hidden>
    <Validation.StringLength(50)> _
    Public Property State() As String Implements IAddress.State
        Get
            Return GetProperty(_StateProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_StateProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the company's postcode.
    ''' </summary>
    ''' <hidden>True</hidden>
    <Validation.StringLength(25)> _
    Public Property PostCode() As String Implements IAddress.PostCode
        Get
            Return GetProperty(_PostCodeProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_PostCodeProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the company's country.
    ''' </summary>
    ''' <hidden>True</hidden>
    <Validation.StringLength(50)> _
    Public Property Country() As String Implements IAddress.Country
        Get
            Return GetProperty(_CountryProperty)
        End Get
        Set(value As String)
            SetProperty(_CountryProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets the company's address type.
    ''' </summary>
    ''' <hidden>True</hidden>
    Public ReadOnly Property AddressType() As AddressType Implements IAddress.AddressType
        Get
            ' This is read-only, unlike the other IAddress members here.
            Return GetProperty(_AddressTypeProperty)
        End Get
    End Property

#End Region

#Region " Validation Rules "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Add business rules
    ''' </summary>
    ''' <hidden>True</hidden>
    ''' ----------------------------------------------------------------------------
    Protected Overrides Sub AddBusinessRules()

        ' The base rules are added first so that the address rules below are added on top of them.
        MyBase.AddBusinessRules()

        ' These rules are typed to IAddress, so the same checks serve every class that implements
        ' that interface.
        ValidationRules.AddRule(Of IAddress)(AddressOf Validation.CommonRules.StreetRequired, _StreetProperty)
        ValidationRules.AddRule(Of IAddress)(AddressOf Validation.CommonRules.CountryRequired, _CountryProperty)

        ' Priority 1 puts this rule after the required rules, which use the default priority, so
        ' it runs once those checks have been made for the same property.
        ValidationRules.AddRule(Of CompanyAddress)(AddressOf SetDefaultCountry, _StreetProperty, 1)

        ' Each call links a field to Street, so a change to postcode, suburb, state or country
        ' also runs the required and default-country rules attached to Street.
        ValidationRules.AddDependentProperty(_PostCodeProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_SuburbProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_StateProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_CountryProperty, _StreetProperty)
    End Sub

    ''' <summary>
    ''' The rule is only allowed to change data when a property has just been edited. It must not do
    ''' so during a general validation pass.
    ''' </summary>
    Private Shared Function SetDefaultCountry(target As CompanyAddress, e As Csla.Validation.RuleArgs) As Boolean

        ' In every other rule state the rule reports success without doing anything, so it never
        ' blocks validation.
        If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then
            Return True
        End If

        ' The result of the shared rule becomes the result of this rule.
        Return Validation.CommonRules.SetDefaultCountry(target, e)
    End Function

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' A private constructor to prevent direct creation of this object and thus
    ''' enforce the use of the factory methods, which are housed within this class
    ''' </summary>
    ''' <hidden>True</hidden>
    ''' ----------------------------------------------------------------------------
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Fetch an object by populating it with data from the database.
    ''' </summary>
    ''' <param name="addressType">The address type.</param>
    ''' <param name="edr">A <see cref="ExtendedSafeDataReader" /> object that wraps a data reader.</param>
    ''' <returns>A reference to the populated business object.</returns>
    ''' <remarks>The CompanyAddress object calls this method to populate the properties with data from the database.</remarks>
    ''' ------------------------------------------------------------------------------
    Friend Shared Function GetObject(addressType As AddressType, edr As ExtendedSafeDataReader) As CompanyAddress
        ' The data portal passes both arguments to Child_Fetch. The reader must already be on the
        ' company row, because nothing here calls Read.
        Return DataPortal.FetchChild(Of CompanyAddress)(addressType, edr)
    End Function

    ''' <summary>
    ''' Creates a new instance of the class
    ''' </summary>
    ''' <param name="addressType">The address type.</param>
    ''' <returns>A new instance</returns>
    ''' ------------------------------------------------------------------------------
    Public Shared Function CreateObject(ByVal addressType As AddressType) As CompanyAddress
        ' The data portal calls Child_Create with this type, which marks the object as a new
        ' child.
        Return DataPortal.CreateChild(Of CompanyAddress)(addressType)
    End Function

#End Region

#Region " Dataportal "
    Protected Overloads Sub Child_Create(ByVal addressType As AddressType)

        ' LoadProperty skips rules and authorization, so a new address starts with no broken rules
        ' raised by these initial values.
        LoadProperty(_IdProperty, Convert.ToInt32(addressType))
        LoadProperty(_AddressTypeProperty, addressType)

        ' Every text field starts as an empty string, so a new address has no Nothing values when
        ' it is validated or saved.
        LoadProperty(_StreetProperty, String.Empty)
        LoadProperty(_SuburbProperty, String.Empty)
        LoadProperty(_StateProperty, String.Empty)
        LoadProperty(_CountryProperty, String.Empty)
        LoadProperty(_PostCodeProperty, String.Empty)

    End Sub

    Protected Overloads Sub Child_Fetch(ByVal addressType As AddressType, edr As ExtendedSafeDataReader)

        'Read data from source into the object properties
        Dim streetColumn As String = String.Empty
        Dim suburbColumn As String = String.Empty
        Dim stateColumn As String = String.Empty
        Dim countryColumn As String = String.Empty
        Dim postCodeColumn As String = String.Empty

        ' Only the column prefix differs between types, for example Postal reads PostalStreet,
        ' PostalSuburb and so on. Any type not listed here leaves the column names unset. This
        ' mapping must be kept in step with the one in CompanyAddressInfo.Fetch.
        Select Case addressType
            Case Enumerations.AddressType.Physical

                streetColumn = "PhysicalStreet"
                suburbColumn = "PhysicalSuburb"
                stateColumn = "PhysicalState"
                countryColumn = "PhysicalCountry"
                postCodeColumn = "PhysicalPostCode"

            Case Enumerations.AddressType.Postal

                streetColumn = "PostalStreet"
                suburbColumn = "PostalSuburb"
                stateColumn = "PostalState"
                countryColumn = "PostalCountry"
                postCodeColumn = "PostalPostCode"

            Case Enumerations.AddressType.Delivery

                streetColumn = "DeliveryStreet"
                suburbColumn = "DeliverySuburb"
                stateColumn = "DeliveryState"
                countryColumn = "DeliveryCountry"
                postCodeColumn = "DeliveryPostCode"

        End Select

        With edr

            ' Id and type are set from the argument, not from the reader, which gives the same
            ' result as Child_Create.
            LoadProperty(_IdProperty, Convert.ToInt32(addressType))
            LoadProperty(_AddressTypeProperty, addressType)

            ' Fetched values are loaded without running the rules. Length limits and required
            ' checks are applied only when the fields are later edited or revalidated.
            LoadProperty(_StreetProperty, .GetString(streetColumn))
            LoadProperty(_SuburbProperty, .GetString(suburbColumn))
            LoadProperty(_StateProperty, .GetString(stateColumn))
            LoadProperty(_CountryProperty, .GetString(countryColumn))
            LoadProperty(_PostCodeProperty, .GetString(postCodeColumn))

        End With

    End Sub

    ''' <summary>
    ''' The data portal calls this while the parent company is saved. New and existing addresses
    ''' both go through the same single write.
    ''' </summary>
    Protected Overloads Sub Child_Update(parent As Company)
        DoInsertUpdate(parent)
    End Sub

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Self deletion of the Business Object.
    ''' There are no objects with a lower level of aggregation
    ''' </summary>
    ''' <hidden>True</hidden>
    ''' ----------------------------------------------------------------------------
    Protected Overrides Sub Child_DeleteSelf()
        ' Any attempt to delete an address fails, including removing it from a parent collection
        ' and saving, so a company always keeps its addresses.
        Throw New InvalidProgramException("Cannot delete a company address")
    End Sub
#End Region

#Region " Data Access "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Do the update/insert
    ''' </summary>
    ''' <hidden>True</hidden>
    ''' ----------------------------------------------------------------------------
    Private Sub DoInsertUpdate(parent As Company)

        ' Both an insert and an update are a single call to this procedure. The address type is
        ' the only value sent that identifies which address is written.
        Const sp As String = "[cm].[mergeCompanyAddress]"

        'Do the insert/update
        Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand

                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = sp

                    ' The property getters below run inside this block, so reading values for the
                    ' parameters skips the authorization checks.
                    Using bypass = BypassPropertyChecks

                        With .Parameters
                            ' The type is sent as its integer, the same number used as Id.
                            .AddWithValue("@AddressTypeId", Convert.ToInt32(AddressType))
                            .AddWithValue("@Street", Street)
                            .AddWithValue("@State", State)
                            .AddWithValue("@PostCode", PostCode)
                            .AddWithValue("@Suburb", Suburb)
                            .AddWithValue("@Country", Country)
                            .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        End With
                        ' The row count is not checked. A database error goes up to the parent's
                        ' save and stops it.
                        .ExecuteNonQuery()

                    End Using

                End With

            End Using

        End Using

    End Sub

#End Region

End Class

''' <summary>
''' represents a company's address details
''' </summary>
<Serializable()>
Public Class CompanyAddressInfo
    Inherits CalvefenReadOnlyBase(Of CompanyAddressInfo)

#Region " State Fields "

    ''' <summary>
    ''' These fields are set only in Fetch, and nothing changes them afterwards.
    ''' </summary>
    Private _Id As Integer
    Private _street As String
    Private _suburb As String
    Private _state As String
    Private _postCode As String
    Private _country As String

#End Region

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property Street As String
        Get
            Return _street
        End Get
    End Property

    Public ReadOnly Property Suburb As String
        Get
            Return _suburb
        End Get
    End Property

    Public ReadOnly Property State As String
        Get
            Return _state
        End Get
    End Property

    Public ReadOnly Property PostCode As String
        Get
            Return _postCode
        End Get
    End Property

    Public ReadOnly Property Country As String
        Get
            Return _country
        End Get
    End Property

#Region " Business Methods "
#End Region

#Region " Validation Rules "

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' A private constructor to prevent direct creation of this object and thus
    ''' enforce the use of the factory methods, which are housed within this class
    ''' </summary>
    ''' <hidden>True</hidden>
    ''' ----------------------------------------------------------------------------
    Private Sub New(ByVal addressType As AddressType, ByVal dr As ExtendedSafeDataReader)
        ' The constructor reads immediately, so the reader must already be on the row when
        ' GetObject is called.
        Fetch(addressType, dr)
    End Sub

    ''' <summary>
    ''' Fetch an object by populating it with data from the database.
    ''' </summary>
    ''' <param name="dr">A <see cref="ExtendedSafeDataReader" /> object that wraps a data reader.</param>
    ''' <returns>A reference to the populated business object.</returns>
    Friend Shared Function GetObject(ByVal addressType As AddressType, ByVal dr As ExtendedSafeDataReader) As CompanyAddressInfo
        ' The object is built directly, without the data portal. This lets the caller fill several
        ' of these objects from one open reader row, as CompanyInfo does for the three address
        ' types.
        Return New CompanyAddressInfo(addressType, dr)
    End Function

#End Region

#Region " Data Access "

    Private Sub Fetch(ByVal addressType As AddressType, ByVal dr As ExtendedSafeDataReader)

        'Read data from source into the object properties
        Dim streetColumn As String = String.Empty
        Dim suburbColumn As String = String.Empty
        Dim stateColumn As String = String.Empty
        Dim countryColumn As String = String.Empty
        Dim postCodeColumn As String = String.Empty

        ' The column names are chosen exactly as in CompanyAddress.Child_Fetch, so the editable
        ' and read-only forms of one type read the same columns.
        Select Case addressType
            Case Enumerations.AddressType.Physical

                streetColumn = "PhysicalStreet"
                suburbColumn = "PhysicalSuburb"
                stateColumn = "PhysicalState"
                countryColumn = "PhysicalCountry"
                postCodeColumn = "PhysicalPostCode"

            Case Enumerations.AddressType.Postal

                streetColumn = "PostalStreet"
                suburbColumn = "PostalSuburb"
                stateColumn = "PostalState"
                countryColumn = "PostalCountry"
                postCodeColumn = "PostalPostCode"

            Case Enumerations.AddressType.Delivery

                streetColumn = "DeliveryStreet"
                suburbColumn = "DeliverySuburb"
                stateColumn = "DeliveryState"
                countryColumn = "DeliveryCountry"
                postCodeColumn = "DeliveryPostCode"

        End Select

        With dr

            ' Id is the integer value of the address type, as in CompanyAddress, not a value from
            ' the row.
            _Id = Convert.ToInt32(addressType)
            _street = .GetString(streetColumn)
            _suburb = .GetString(suburbColumn)
            _state = .GetString(stateColumn)
            _country = .GetString(countryColumn)
            _postCode = .GetString(postCodeColumn)

        End With

    End Sub

#End Region

End Class
End Namespace
