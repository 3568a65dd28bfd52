' A child address holding street, suburb, state, postcode and country, created new or loaded from
' a data reader row through the child data portal. Its Id always comes from GetNextId rather than
' from the row. Its child insert, update and delete handlers are empty, so this class itself
' writes nothing to the database. Validation requires a street and, while rules run in the Online
' state with a non-empty street, fills a default country through CommonRules. Dependent-property
' links re-run the street rules whenever another field changes.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Core

Namespace Service

<Serializable()>
Public Class Address
    Inherits CalvefenGeneralBusinessBase(Of Address)
    Implements IAddress, ICloneAsNew

#Region " Business Methods "


    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Street)
    <StringLength(255)>
    Public Property Street As String Implements IAddress.Street
        Get
            Return GetProperty(_StreetProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_StreetProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suburb)
    <StringLength(100)>
    Public Property Suburb As String Implements IAddress.Suburb
        Get
            Return GetProperty(_SuburbProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SuburbProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.State)
    <StringLength(50)>
    Public Property State As String Implements IAddress.State
        Get
            Return GetProperty(_StateProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_StateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostCode)
    <StringLength(25)>
    Public Property PostCode As String Implements IAddress.PostCode
        Get
            Return GetProperty(_PostCodeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_PostCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Country)
    <StringLength(50)>
    Public Property Country As String Implements IAddress.Country
        Get
            Return GetProperty(_CountryProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CountryProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AddressTypeProperty As PropertyInfo(Of AddressType) = RegisterProperty(Of AddressType)(Function(c) c.AddressType)
    ''' <summary>
    ''' The getter returns Physical directly and does not read the registered field that
    ''' Child_Create loads.
    ''' </summary>
    Public ReadOnly Property AddressType As AddressType Implements IAddress.AddressType
        Get
            Return Core.Enumerations.AddressType.Physical
        End Get
    End Property


#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' The required-street rule is typed against IAddress, so the same CommonRules method can
        ' serve any address implementation.
        ValidationRules.AddRule(Of IAddress)(AddressOf CommonRules.StreetRequired, _StreetProperty)
        ' With Information severity, a result from the default-country rule is reported without
        ' marking the address invalid, because CSLA counts only Error-severity rules against
        ' validity.
        ValidationRules.AddRule(Of Address)(AddressOf SetDefaultCountry,
            New Csla.Validation.RuleArgs(_StreetProperty) With {.Severity = Csla.Validation.RuleSeverity.Information})
        ' Changing Street re-checks Country's rules.
        ValidationRules.AddDependentProperty(_StreetProperty, _CountryProperty)

        ' Editing any of these fields re-runs Street's rules, so both the required check and the
        ' default-country rule are evaluated again.
        ValidationRules.AddDependentProperty(_SuburbProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_StateProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_PostCodeProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_CountryProperty, _StreetProperty)
    End Sub

    ''' <summary>
    ''' Returning True counts the rule as passed. The default is skipped whenever the rule state is
    ''' not Online or the street is empty, so a country is only supplied once a street exists.
    ''' </summary>
    Private Shared Function SetDefaultCountry(ByVal target As Address, e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState() <> ValidationRuleState.Online Then Return True
        If target.Street = "" Then Return True
        Return CommonRules.SetDefaultCountry(target, e)

    End Function
#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' Turns off CSLA's IEditableObject handling, so data-binding BeginEdit and CancelEdit
        ' calls do not snapshot or restore this child.
        DisableIEditableObject = True
    End Sub

    Friend Shared Function NewObject() As Address
        ' Physical is passed through the data portal as the argument to Child_Create.
        Return DataPortal.CreateChild(Of Address)(Core.Enumerations.AddressType.Physical)
    End Function

    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As Address
        Return DataPortal.FetchChild(Of Address)(edr)
    End Function

    Private Overloads Sub Child_Create(newAddressType As AddressType)

        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_AddressTypeProperty, newAddressType)
        MyBase.Child_Create()

    End Sub

    Protected Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        ' The Id is generated locally; the reader supplies only the address text columns.
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_StreetProperty, edr.GetString("Street"))
        LoadProperty(_SuburbProperty, edr.GetString("Suburb"))
        LoadProperty(_StateProperty, edr.GetString("State"))
        LoadProperty(_PostCodeProperty, edr.GetString("PostCode"))
        LoadProperty(_CountryProperty, edr.GetString("Country"))
        ' Rules run in the OnFetch state, so SetDefaultCountry leaves loaded values as read.
        CheckRules(Validation.ValidationRuleState.OnFetch)

    End Sub

    ''' <summary>
    ''' The data portal calls these when the parent saves its children. They do nothing, so saving
    ''' an address performs no database work here.
    ''' </summary>
    Protected Overloads Sub Child_Insert()

    End Sub

    Protected Overloads Sub Child_Update()


    End Sub

    Protected Overrides Sub Child_DeleteSelf()


    End Sub

#End Region

#Region "IcloneAsNew"
    ''' <summary>
    ''' The address is marked new and given a fresh Id, so the copy is treated as a new child
    ''' distinct from its source.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
        MarkNew()
        SetProperty(_IdProperty, GetNextId)
    End Sub
#End Region

End Class

End Namespace
