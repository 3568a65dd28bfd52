' Editable delivery address that belongs to a DeliveryAddressList and is saved through its parent
' Customer. Its values are CSLA managed properties. AddBusinessRules links the other address parts
' to Street's rules, and when one address is set primary, the other addresses in the same list are
' cleared. NewObject creates children and marks the first one in a list as primary. Fetched
' children are filled from a data reader row. Inserts and updates both go through one merge stored
' procedure, which writes the database id back into Id.
Imports Calvefen.Vision.Platform.Validation
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors
 <Serializable()> _
Public Class DeliveryAddress
    Inherits CalvefenGeneralBusinessBase(Of DeliveryAddress)
    Implements IAddress
    Implements ICloneAsNew


#Region " Business Methods "

    ''' <summary>
    ''' Id is read-only to callers. It comes from GetNextId for new or cloned objects, from the
    ''' AddressId column on fetch, and from the stored procedure's output after each save.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id", "Id"))
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _DeliveryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("DeliveryCode", "Delivery Code"))
    <Validation.Required(), Validation.StringLength(25)>
    Public Property DeliveryCode() As String
        Get
            Return GetProperty(_DeliveryCodeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DeliveryCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PrimaryAddressProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("PrimaryAddress", "Primary Address"))
    Public Property PrimaryAddress() As Boolean
        Get
            Return GetProperty(_PrimaryAddressProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_PrimaryAddressProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Street", "Street"))
    <Validation.StringLength(255)>
    Public Property Street() As String Implements IAddress.Street
        Get
            Return GetProperty(_StreetProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_StreetProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Suburb", "Suburb"))
    <Validation.StringLength(100)>
    Public Property Suburb() As String Implements IAddress.Suburb
        Get
            Return GetProperty(_SuburbProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SuburbProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("State", "State"))
    <Validation.StringLength(50)>
    Public Property State() As String Implements IAddress.State
        Get
            Return GetProperty(_StateProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_StateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("PostCode", "PostCode"))
    <Validation.StringLength(25)>
    Public Property PostCode() As String Implements IAddress.PostCode
        Get
            Return GetProperty(_PostCodeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_PostCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Country", "Country"))
    <Validation.StringLength(50)>
    Public Property Country() As String Implements IAddress.Country
        Get
            Return GetProperty(_CountryProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CountryProperty, value)
        End Set
    End Property

    Public ReadOnly Property AddressType() As Enumerations.AddressType Implements IAddress.AddressType
        Get
            Return Enumerations.AddressType.Delivery
        End Get
    End Property

    ''' <summary>
    ''' Street and Country get required rules written against IAddress, so the same rule methods can
    ''' serve any address type.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ValidationRules.AddRule(Of IAddress)(AddressOf CommonRules.StreetRequired, _StreetProperty)
        ValidationRules.AddRule(Of IAddress)(AddressOf CommonRules.CountryRequired, _CountryProperty)
        ' In CSLA, a change to the first property also reruns the rules of the second, so editing
        ' postcode, suburb, state or country re-checks the Street rules.
        ValidationRules.AddDependentProperty(_PostCodeProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_SuburbProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_StateProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_CountryProperty, _StreetProperty)

        ValidationRules.AddRule(Of DeliveryAddress)(AddressOf PrimaryDeliveryAddressUpdated, _PrimaryAddressProperty)
    End Sub

    ''' <summary>
    ''' Runs when PrimaryAddress changes. It acts only in the Normal rule state, inside a
    ''' DeliveryAddressList, and when this address is now primary. It then sets PrimaryAddress to
    ''' False on every other item whose Id differs. Each sibling's rule runs in turn but sees False
    ''' and skips the branch, so the change does not cascade further. It always returns True, so it
    ''' never records a broken rule.
    ''' </summary>
    Private Shared Function PrimaryDeliveryAddressUpdated(target As DeliveryAddress, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState = ValidationRuleState.Normal AndAlso TypeOf target.Parent Is DeliveryAddressList AndAlso target.PrimaryAddress Then
            Dim parent As DeliveryAddressList = DirectCast(target.Parent, DeliveryAddressList)
            Dim othersPrimary = parent.ToList.Where(Function(del) del.Id <> target.Id)
            othersPrimary.ToList.ForEach(Sub(o) o.PrimaryAddress = False)
        End If
        Return True
    End Function


#End Region

#Region " Constructors "

    ''' <summary>
    ''' Turning off IEditableObject stops data binding from beginning, cancelling or committing edit
    ''' levels on this child.
    ''' </summary>
    Private Sub New()
        DisableIEditableObject = True
    End Sub

#End Region

#Region " Data Access "

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As DeliveryAddress
        Return DataPortal.FetchChild(Of DeliveryAddress)(dr)
    End Function

    ''' <summary>
    ''' RecordCount is the number of items already in the owning list; Child_Create uses it to
    ''' decide whether the new address starts as primary.
    ''' </summary>
    Friend Shared Function NewObject(ByVal RecordCount As Integer) As DeliveryAddress
        Return DataPortal.CreateChild(Of DeliveryAddress)(New SingleCriteria(Of DeliveryAddress, Integer)(RecordCount))
    End Function

    ''' <summary>
    ''' Worked case: on an empty list the count is 0, so the address starts primary with code
    ''' "PRIMARY". A second address gets 1 and keeps the default values.
    ''' </summary>
    Private Overloads Sub Child_Create(ByVal criteria As Csla.SingleCriteria(Of DeliveryAddress, Integer))
        LoadProperty(_IdProperty, GetNextId())
        ' Set the initial state
        If 0 = criteria.Value Then
            MyBase.LoadProperty(_PrimaryAddressProperty, True)
            MyBase.LoadProperty(_DeliveryCodeProperty, "PRIMARY")
        End If
        MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' LoadProperty sets values without running rules, so a fetched primary row does not clear its
    ''' siblings. Each column named here must be present in the row the list selects.
    ''' </summary>
    Protected Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            LoadProperty(_IdProperty, .GetInteger("AddressId"))
            LoadProperty(_StreetProperty, .GetString("Street"))
            LoadProperty(_SuburbProperty, .GetString("Suburb"))
            LoadProperty(_StateProperty, .GetString("State"))
            LoadProperty(_PostCodeProperty, .GetString("PostCode"))
            LoadProperty(_CountryProperty, .GetString("Country"))
            LoadProperty(_DeliveryCodeProperty, .GetString("DeliveryCode"))
            LoadProperty(_PrimaryAddressProperty, .GetBoolean("IsPrimary"))
        End With
    End Sub

    ''' <summary>
    ''' Insert and update share DoInsertUpdate because one merge procedure covers both. The parent
    ''' supplies the owning customer's id.
    ''' </summary>
    Protected Sub Child_Insert(ByVal parent As Customer)
        DoInsertUpdate(parent)
    End Sub

    Protected Sub Child_Update(ByVal parent As Customer)
        DoInsertUpdate(parent)
    End Sub

    ''' <summary>
    ''' Only the address id identifies the row to delete; the parent argument is not read.
    ''' </summary>
    Private Sub Child_DeleteSelf(ByVal parentAccount As Customer)
        Using cm = Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[dr].[deleteDeliveryAddress]"
                cmd.Parameters.AddWithValue("@AddressId", Id)
                cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    Private Sub DoInsertUpdate(ByVal parent As Customer)
        Using cm = Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[dr].[mergeDeliveryAddress]"
                ' BypassPropertyChecks lets the property getters below read values without
                ' authorization or rule checks while the save runs.
                Using BypassPropertyChecks
                    With cmd
                        ' InputOutput sends the current Id in and reads back the id the procedure
                        ' leaves in the parameter.
                        .Parameters.AddWithValue("@AddressId", Id).Direction = ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@ParentId", parent.Id)
                        .Parameters.AddWithValue("@AddressTypeId", Convert.ToInt32(AddressType))
                        .Parameters.AddWithValue("@Street", Street)
                        .Parameters.AddWithValue("@State", State)
                        .Parameters.AddWithValue("@PostCode", PostCode)
                        .Parameters.AddWithValue("@Suburb", Suburb)
                        .Parameters.AddWithValue("@Country", Country)
                        .Parameters.AddWithValue("@DeliveryCode", DeliveryCode)
                        .Parameters.AddWithValue("@IsPrimary", PrimaryAddress)

                        .ExecuteNonQuery()

                        ' The returned id replaces Id, so a newly inserted address carries its
                        ' database id into later updates and deletes.
                        LoadProperty(_IdProperty, Convert.ToInt32(.Parameters("@AddressId").Value))

                    End With
                End Using
            End Using
        End Using
    End Sub

#End Region

#Region " ICloneAsNew "

    ''' <summary>
    ''' MarkNew makes the next save go through Child_Insert. The Id is replaced with a new GetNextId
    ''' value, as in Child_Create, and all other values are kept.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
        MarkNew()
        LoadProperty(_IdProperty, GetNextId)
    End Sub

#End Region

End Class
End Namespace
