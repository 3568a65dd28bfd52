' Models one address of a given kind, such as physical or postal, as an editable child object. The
' parent creates one with NewObject, or loads one from its own reader row with GetObject; there
' the kind picks which prefixed columns are read. Both paths take the Id from GetNextId rather
' than from the data. Validation requires a street and a country, may fill in a default country,
' and links the fields so a change to one rechecks another.
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace ContactManagement

<Serializable()> _
Public Class Address
    Inherits CalvefenGeneralBusinessBase(Of Address)
    Implements IAddress, ICloneAsNew

    #Region " Attributes and Properties "

    ' ReSharper disable InconsistentNaming
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Street)
    Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suburb)
    Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.State)
    Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostCode)
    Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Country)
    Private Shared ReadOnly _AddressTypeProperty As PropertyInfo(Of Enumerations.AddressType) = RegisterProperty(Of Enumerations.AddressType)(Function(c) c.AddressType)
    ' ReSharper restore InconsistentNaming

    <StringLength(255)> _
    Public Property Street() As String Implements IAddress.Street
        Get
            Return GetProperty(_StreetProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_StreetProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The StringLength attributes declare a maximum length for each field: 255 for Street, 100 for
    ''' Suburb, 50 for State and Country, and 25 for PostCode.
    ''' </summary>
    <StringLength(100)> _
    Public Property Suburb() As String Implements IAddress.Suburb
        Get
            Return GetProperty(_SuburbProperty)
            End Get
        Set(ByVal value As String)
            SetProperty(_SuburbProperty, value)
        End Set
    End Property

    <StringLength(50)> _
    Public Property State() As String Implements IAddress.State
        Get
            Return GetProperty(_StateProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_StateProperty, value)
        End Set
    End Property

    <StringLength(25)> _
    Public Property PostCode() As String Implements IAddress.PostCode
        Get
            Return GetProperty(_PostCodeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_PostCodeProperty, value)
        End Set
    End Property

    <StringLength(50)> _
    Public Property Country() As String Implements IAddress.Country
        Get
            Return GetProperty(_CountryProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CountryProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The kind has no setter. It is fixed by Child_Create or Child_Fetch and changes only through
    ''' LoadProperty.
    ''' </summary>
    Public ReadOnly Property AddressType() As Enumerations.AddressType Implements IAddress.AddressType
        Get
            Return GetProperty(_AddressTypeProperty)
        End Get
    End Property

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    #End Region

    #Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' These rules are registered against IAddress, so the shared CommonRules checks take any
        ' IAddress, not just this class.
        ValidationRules.AddRule(Of IAddress)(AddressOf CommonRules.StreetRequired, _StreetProperty)
        ValidationRules.AddRule(Of IAddress)(AddressOf CommonRules.CountryRequired, _CountryProperty)

        ' Attached to Street, so it runs whenever Street's rules are checked, including through
        ' the dependencies below.
        ValidationRules.AddRule(Of Address)(AddressOf SetDefaultCountry, _StreetProperty)

        ' Each call makes a check of the first property also run the second property's rules.
        ' Changing PostCode, Suburb or State rechecks Street, and Street and Country recheck each
        ' other, so either change revisits the required-street rule and the default-country rule.
        ValidationRules.AddDependentProperty(_PostCodeProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_SuburbProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_StateProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_StreetProperty, _CountryProperty)
        ValidationRules.AddDependentProperty(_CountryProperty, _StreetProperty)
    End Sub

    ''' <summary>
    ''' Defers to CommonRules.SetDefaultCountry only when the rule runs because a property changed
    ''' and the street is not empty; otherwise it returns True and the rule passes. For example,
    ''' typing a street on a blank address calls the default-country logic, while an empty street
    ''' skips it.
    ''' </summary>
    Private Shared Function SetDefaultCountry(ByVal target As Address, ByVal e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState = Validation.ValidationRuleState.PropertyHasChanged AndAlso _
           target.Street <> "" Then
            Return CommonRules.SetDefaultCountry(target, e)
        End If
        Return True
    End Function

    #End Region

    #Region " Factory Methods "

    Private Sub New()
        ' Turns off the base class's IEditableObject support for this object.
        DisableIEditableObject = True
        ' Require use of factory methods
    End Sub


    Friend Shared Function NewObject(ByVal AddressType As Enumerations.AddressType) As Address
        Return DataPortal.CreateChild(Of Address)(AddressType)
    End Function

    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal AddressType As Enumerations.AddressType) As Address
        Return DataPortal.FetchChild(Of Address)(edr, AddressType)
    End Function

    #End Region

    #Region " Data Access Methods "

    Private Overloads Sub Child_Create(ByVal addressType As Enumerations.AddressType)
        ' The Id is generated locally by GetNextId, not read from the database.
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_AddressTypeProperty, addressType)
        MyBase.Child_Create()
    End Sub

    Protected Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal addressType As Enumerations.AddressType)
        With edr
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_AddressTypeProperty, addressType)
            ' Fill the appropriate address from the dataReader
            Select Case addressType
                Case Enumerations.AddressType.Physical
                    LoadProperty(_StreetProperty, .GetString("PhysicalStreet"))
                    LoadProperty(_SuburbProperty, .GetString("PhysicalSuburb"))
                    LoadProperty(_StateProperty, .GetString("PhysicalState"))
                    LoadProperty(_CountryProperty, .GetString("PhysicalCountry"))
                    LoadProperty(_PostCodeProperty, .GetString("PhysicalPostCode"))
                Case Enumerations.AddressType.Postal
                    LoadProperty(_StreetProperty, .GetString("PostalStreet"))
                    LoadProperty(_SuburbProperty, .GetString("PostalSuburb"))
                    LoadProperty(_StateProperty, .GetString("PostalState"))
                    LoadProperty(_CountryProperty, .GetString("PostalCountry"))
                    LoadProperty(_PostCodeProperty, .GetString("PostalPostCode"))
            End Select

            ' Rules run once, after all fields are loaded, so each check sees the complete
            ' address.
            CheckRules(ValidationRuleState.OnFetch)
        End With
    End Sub

    Protected Overloads Sub Child_Insert()
    End Sub

    Protected Overloads Sub Child_Update()
    End Sub

    Protected Overrides Sub Child_DeleteSelf()
    End Sub


    #End Region

    #Region " ICloneAsNew Implementation "

    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
        ' MarkNew makes the copy count as unsaved, and the fresh Id keeps it apart from the object
        ' it was cloned from.
        MarkNew()
        SetProperty(_IdProperty, GetNextId)
    End Sub

    #End Region

End Class
End Namespace
