' Represents one editable address of a given type that belongs to a staff record, loaded and saved
' as a CSLA child object. GetObject chooses the path. Child_Create handles a parent with no
' positive Id. Child_Fetch reads the matching row, or starts a fresh address of the requested type
' when none exists. The parent's save later calls Child_Insert or Child_Update, which both run one
' stored procedure and write the returned key back into Id, while deleting is refused. Validation
' requires Street and Country, and fills in a default Country when an edited Street is non-empty.
Option Explicit On
Option Strict On
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Security

Namespace JobCosting
<Serializable()> _
Public Class Address
    Inherits CalvefenGeneralBusinessBase(Of Address)
    Implements IAddress

#Region "Business Properties"

    ''' <summary>
    ''' Id has no setter and is set only through LoadProperty: from GetNextId for a new or missing
    ''' address, from AddressId on fetch, and from the procedure's output after a save.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Street"))
    <StringLength(255)> _
    Public Property Street() As String Implements IAddress.Street
        Get
            Return GetProperty(_StreetProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_StreetProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Suburb"))
    <StringLength(100)> _
    Public Property Suburb() As String Implements IAddress.Suburb
        Get
            Return GetProperty(_SuburbProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SuburbProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("State"))
    <StringLength(50)> _
    Public Property State() As String Implements IAddress.State
        Get
            Return GetProperty(_StateProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_StateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("PostCode"))
    <StringLength(25)> _
    Public Property PostCode() As String Implements IAddress.PostCode
        Get
            Return GetProperty(_PostCodeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_PostCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Country"))
    <StringLength(50)> _
    Public Property Country() As String Implements IAddress.Country
        Get
            Return GetProperty(_CountryProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CountryProperty, value)
        End Set
    End Property

    ' Do not make setter public as the address type of 
    ' this class is not allowed to change
    Private Shared ReadOnly _AddressTypeProperty As PropertyInfo(Of AddressType) = RegisterProperty(Of AddressType)(New PropertyInfo(Of AddressType)("AddressType"))
    ''' <summary>
    ''' The type is fixed from the argument given to GetObject when the object is created or
    ''' fetched, and is sent to the database as its integer value.
    ''' </summary>
    Public ReadOnly Property AddressType() As AddressType Implements IAddress.AddressType
        Get
            Return GetProperty(_AddressTypeProperty)
        End Get
    End Property

#End Region

#Region "Validation Rules"

    ''' <summary>
    ''' Street and Country are each required. SetDefaultCountry is attached to Street with priority
    ''' 1, so it runs after the priority-0 rules on that property. The dependent links make an edit
    ''' to PostCode, Suburb or State re-run the Street rules, and tie Street and Country in both
    ''' directions, so changing one re-checks the other.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()

        ValidationRules.AddRule(Of IAddress)(AddressOf CommonRules.StreetRequired, _StreetProperty)
        ValidationRules.AddRule(Of IAddress)(AddressOf CommonRules.CountryRequired, _CountryProperty)

        ValidationRules.AddRule(Of Address)(AddressOf SetDefaultCountry, _StreetProperty, 1)
        ValidationRules.AddDependentProperty(_PostCodeProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_SuburbProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_StateProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_StreetProperty, _CountryProperty)
        ValidationRules.AddDependentProperty(_CountryProperty, _StreetProperty)

    End Sub

    ''' <summary>
    ''' Acts only while RuleState is PropertyHasChanged and Street is non-empty, and otherwise
    ''' returns True without touching Country. VB compares a Nothing Street as equal to "", so a
    ''' null Street also takes the True branch. The actual defaulting and its result come from
    ''' CommonRules.SetDefaultCountry.
    ''' </summary>
    Private Shared Function SetDefaultCountry(ByVal target As Address, ByVal e As RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True
        If target.Street <> "" Then
            Return CommonRules.SetDefaultCountry(target, e)
        Else
            Return True
        End If
    End Function

#End Region

#Region "Factory Methods"

    Private Sub New()
        ' require use of factory methods
        DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' A parentId of zero or below sends the call to Child_Create without querying, so no database
    ''' lookup is made; for example, 0 creates a new child while 42 goes to Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(ByVal parentId As Integer, ByVal addressType As AddressType) As Address
        If parentId <= 0 Then
            Return DataPortal.CreateChild(Of Address)(addressType)
        Else
            Return DataPortal.FetchChild(Of Address)(parentId, addressType)
        End If
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Id and type are loaded before the base Child_Create runs, so both are already set when the
    ''' base logic executes.
    ''' </summary>
    Private Sub Child_Create(ByVal addressType As AddressType)

        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_AddressTypeProperty, addressType)

        MyBase.Child_Create()

    End Sub

    ''' <summary>
    ''' Looks up this staff member's address of the given type using parameterised values; only the
    ''' first row read is used.
    ''' </summary>
    Protected Sub Child_Fetch(ByVal parentId As Integer, ByVal addressType As AddressType)

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = ctx.Connection.CreateCommand
                command.CommandType = CommandType.Text
                command.CommandText = _
                    String.Format("SELECT * FROM {0} WHERE {1} = {2} AND {3} = {4}", _
                                    "[jc].[Address]", _
                                    "StaffId", "@ParentId", _
                                    "AddressTypeId", "@AddressTypeId")
                command.Parameters.AddWithValue("@ParentId", parentId)
                command.Parameters.AddWithValue("@AddressTypeId", addressType)
                Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                    If dr.Read Then
                        With dr
                            LoadProperty(_IdProperty, .GetInteger("AddressId"))
                            LoadProperty(_AddressTypeProperty, addressType)
                            LoadProperty(_StreetProperty, .GetString("Street"))
                            LoadProperty(_SuburbProperty, .GetString("Suburb"))
                            LoadProperty(_StateProperty, .GetString("State"))
                            LoadProperty(_CountryProperty, .GetString("Country"))
                            LoadProperty(_PostCodeProperty, .GetString("PostCode"))
                        End With
                    Else
                        ' No stored row: the object is filled like a new one, with an Id from
                        ' GetNextId and the requested type, and the other fields left at their
                        ' defaults.
                        LoadProperty(_IdProperty, GetNextId)
                        LoadProperty(_AddressTypeProperty, addressType)
                    End If
                End Using

                ' Rules are checked once, in the OnFetch state, after loading, whether or not a
                ' row was found.
                CheckRules(ValidationRuleState.OnFetch)
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Insert and update share DoInsertUpdate; the parent Staff supplies the owner Id.
    ''' </summary>
    Protected Sub Child_Insert(ByVal parent As Staff)

        DoInsertUpdate(parent)

    End Sub

    Protected Sub Child_Update(ByVal parent As Staff)

        DoInsertUpdate(parent)

    End Sub

    Protected Overrides Sub Child_DeleteSelf()
        ' A standard address cannot be removed from its parent, so a save that asks this child to
        ' delete itself fails with this exception.
        Throw New InvalidProgramException("Cannot delete a standard address")
    End Sub

    Private Sub DoInsertUpdate(ByVal parent As Staff)

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = ctx.Connection.CreateCommand
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = "[cm].[mergeAddress]"
                ' BypassPropertyChecks lets the getters below read values without the property
                ' checks CSLA would otherwise apply.
                Using BypassPropertyChecks
                    With command
                        .Parameters.AddWithValue("@AddressId", Id).Direction = ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@AddressTypeId", Convert.ToInt32(AddressType))
                        .Parameters.AddWithValue("@ParentType", AddressParentType.Staff)
                        .Parameters.AddWithValue("@ParentId", parent.Id)
                        .Parameters.AddWithValue("@Street", Street)
                        .Parameters.AddWithValue("@State", State)
                        .Parameters.AddWithValue("@PostCode", PostCode)
                        .Parameters.AddWithValue("@Suburb", Suburb)
                        .Parameters.AddWithValue("@Country", Country)

                        .ExecuteNonQuery()

                        LoadProperty(_IdProperty, Convert.ToInt32(.Parameters("@AddressId").Value))

                    End With
                End Using
            End Using
        End Using

    End Sub

#End Region

End Class
End Namespace
