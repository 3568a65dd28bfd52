' Address keeps one editable customer address of a given address type, and AddressDetailInfo is a
' read-only copy of the same row for display. Both load by parent id and address type from the
' address table and read only the first matching row. Address.GetObject builds a blank address
' with a locally generated id when the parent id is zero or less, and fetches otherwise. A fetch
' that finds no row gets the same defaults. Insert and update both call one merge stored
' procedure, whose output id replaces the local one. Deleting an address always throws.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common

Namespace Debtors

''' <summary>
''' Editable child of a Customer. The save methods take that Customer as their parent argument and
''' send its Id as the owning record.
''' </summary>
<Serializable()>
Public Class Address

    Inherits CalvefenGeneralBusinessBase(Of Address)
    Implements IAddress
    Implements ICloneAsNew


#Region " Business Properties and Methods "

#Region " Properties "

    ''' <summary>
    ''' Id has no public setter and only changes through LoadProperty. It comes from GetNextId for
    ''' new, cloned or unmatched objects, from the AddressId column on a fetch, and from the stored
    ''' procedure's output after a save.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(e) e.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property


    Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.Street)
    <StringLength(255)>
    Public Property Street As String Implements IAddress.Street
        Get
            Return GetProperty(_StreetProperty)
        End Get
        Set(value As String)
            SetProperty(_StreetProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.Suburb)
    <StringLength(100)>
    Public Property Suburb As String Implements IAddress.Suburb
        Get
            Return GetProperty(_SuburbProperty)
        End Get
        Set(value As String)
            SetProperty(_SuburbProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.State)
    <StringLength(50)>
    Public Property State As String Implements IAddress.State
        Get
            Return GetProperty(_StateProperty)
        End Get
        Set(value As String)
            SetProperty(_StateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.PostCode)
    <StringLength(25)>
    Public Property PostCode As String Implements IAddress.PostCode
        Get
            Return GetProperty(_PostCodeProperty)
        End Get
        Set(value As String)
            SetProperty(_PostCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.Country)
    <StringLength(50)>
    Public Property Country As String Implements IAddress.Country
        Get
            Return GetProperty(_CountryProperty)
        End Get
        Set(value As String)
            SetProperty(_CountryProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AddressTypeProperty As PropertyInfo(Of AddressType) = RegisterProperty(Of AddressType)(Function(e) e.AddressType)
    ''' <summary>
    ''' AddressType has no setter and is fixed by whichever path built the object. It is part of the
    ''' fetch filter, and DoInsertUpdate sends it as an integer type id.
    ''' </summary>
    Public ReadOnly Property AddressType As AddressType Implements IAddress.AddressType
        Get
            Return GetProperty(_AddressTypeProperty)
        End Get
    End Property


#End Region

    ''' <summary>
    ''' Keeps every field value but marks the object new and gives it a fresh local id. The copy's
    ''' next save therefore sends that id to the merge procedure in place of the source row's id.
    ''' </summary>
    Private Sub Address_ICloneAsNew() Implements ICloneAsNew.CloneAsNew

        MarkNew()
        LoadProperty(_IdProperty, GetNextId)

    End Sub

    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()

        ' The third argument on the SetDefaultCountry rule is a priority of 1. It runs after the
        ' default-priority rules attached to Street.
        ValidationRules.AddRule(Of IAddress)(AddressOf CommonRules.StreetRequired, _StreetProperty)
        ValidationRules.AddRule(Of IAddress)(AddressOf CommonRules.CountryRequired, _CountryProperty)
        ValidationRules.AddRule(Of IAddress)(AddressOf CommonRules.SetDefaultCountry, _StreetProperty, 1)

        ' Editing PostCode, Suburb or State rechecks Street's rules, including the default-country
        ' rule. Street and Country recheck each other, so filling one re-evaluates the other's
        ' required message.
        ValidationRules.AddDependentProperty(_PostCodeProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_SuburbProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_StateProperty, _StreetProperty)
        ValidationRules.AddDependentProperty(_StreetProperty, _CountryProperty)
        ValidationRules.AddDependentProperty(_CountryProperty, _StreetProperty)

    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The constructor is private, so instances come only from GetObject through the data portal.
    ''' Turning off IEditableObject keeps data binding from driving begin/cancel edits on this
    ''' child.
    ''' </summary>
    Private Sub New()
        ' prevent direct creation
        DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' A parent id of zero or less means the parent has no stored row yet, so nothing is fetched.
    ''' For example, 0 gives CreateChild(type), while 42 gives FetchChild(42, type).
    ''' </summary>
    Friend Shared Function GetObject(ByVal parentId As Integer, ByVal addressType As AddressType) As Address

        If parentId <= 0 Then
            Return DataPortal.CreateChild(Of Address)(addressType)
        Else
            Return DataPortal.FetchChild(Of Address)(parentId, addressType)
        End If

    End Function

    ''' <summary>
    ''' The id and type are loaded before the base Child_Create runs, so the object already carries
    ''' them when base creation logic executes.
    ''' </summary>
    Private Sub Child_Create(ByVal addressType As AddressType)

        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_AddressTypeProperty, addressType)
        MyBase.Child_Create()

    End Sub

    ''' <summary>
    ''' The query filters on customer id and address type, and only the first returned row is used.
    ''' The rules are checked after the reader is closed, so the validation state reflects the
    ''' loaded values, or the blank defaults.
    ''' </summary>
    Protected Overloads Sub Child_Fetch(ByVal parentId As Integer, ByVal addressType As AddressType)

        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @CustomerId AND {2} = @AddressTypeId",
                                                "[dr].[Address]",
                                                "CustomerId",
                                                "AddressTypeId")
                cmd.Parameters.AddWithValue("CustomerId", parentId)
                cmd.Parameters.AddWithValue("AddressTypeId", addressType)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                    If dr.Read Then
                        With dr
                            LoadProperty(_IdProperty, dr.GetInteger("AddressId"))
                            LoadProperty(_AddressTypeProperty, addressType)
                            LoadProperty(_StreetProperty, dr.GetString("Street"))
                            LoadProperty(_SuburbProperty, dr.GetString("Suburb"))
                            LoadProperty(_StateProperty, dr.GetString("State"))
                            LoadProperty(_CountryProperty, dr.GetString("Country"))
                            LoadProperty(_PostCodeProperty, dr.GetString("PostCode"))
                        End With
                    Else
                        ' No stored address of this type exists for the customer. The object gets
                        ' the same id and type as Child_Create and stays editable. Because it was
                        ' fetched rather than created, a later save goes through Child_Update.
                        LoadProperty(_IdProperty, GetNextId)
                        LoadProperty(_AddressTypeProperty, addressType)
                    End If
                End Using
                CheckRules(ValidationRuleState.OnFetch)

            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Insert and update share one merge path. A fetched address that had no row, and so holds only
    ''' a local id, is still saved correctly through Child_Update.
    ''' </summary>
    Protected Overloads Sub Child_Insert(parent As Customer)

        DoInsertUpdate(parent)

    End Sub

    Protected Overloads Sub Child_Update(parent As Customer)

        DoInsertUpdate(parent)

    End Sub

    ''' <summary>
    ''' Always throws. Removing an address from its parent's collection and saving the parent fails
    ''' with this exception instead of deleting the row.
    ''' </summary>
    Protected Overrides Sub Child_DeleteSelf()

        Throw New InvalidProgramException("Cannot delete a standard address")

    End Sub

    ''' <summary>
    ''' The current Id goes in as an input/output parameter. The parent type is always Customer.
    ''' BypassPropertyChecks lets the property getters be read here without authorization checks.
    ''' </summary>
    Private Sub DoInsertUpdate(parent As Customer)
        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cm].[mergeAddress]"

                Using BypassPropertyChecks
                    With cmd
                        .Parameters.AddWithValue("@AddressId", Id).Direction = ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@AddressTypeId", Convert.ToInt32(AddressType))
                        .Parameters.AddWithValue("@ParentType", AddressParentType.Customer)
                        .Parameters.AddWithValue("@ParentId", parent.Id)
                        .Parameters.AddWithValue("@Street", Street)
                        .Parameters.AddWithValue("@State", State)
                        .Parameters.AddWithValue("@PostCode", PostCode)
                        .Parameters.AddWithValue("@Suburb", Suburb)
                        .Parameters.AddWithValue("@Country", Country)

                        .ExecuteNonQuery()
                        ' The id returned by the procedure replaces the local one. LoadProperty is
                        ' used so the new id neither triggers rules nor marks the object dirty.
                        LoadProperty(_IdProperty, Convert.ToInt32(.Parameters("@AddressId").Value))

                    End With
                End Using
            End Using
        End Using
    End Sub

#End Region

End Class

''' <summary>
''' Read-only counterpart of Address that is filled from the same query. It has no rules and no save
''' path, and IsValid reports whether a row was found.
''' </summary>
<Serializable()>
Public NotInheritable Class AddressDetailInfo
    Inherits CalvefenReadOnlyBase(Of AddressDetailInfo)

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(e) e.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.Street)
    Public ReadOnly Property Street As String
        Get
            Return GetProperty(_StreetProperty)
        End Get
    End Property

    Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.Suburb)
    Public ReadOnly Property Suburb As String
        Get
            Return GetProperty(_SuburbProperty)
        End Get
    End Property

    Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.State)
    Public ReadOnly Property State As String
        Get
            Return GetProperty(_StateProperty)
        End Get
    End Property

    Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.PostCode)
    Public ReadOnly Property PostCode As String
        Get
            Return GetProperty(_PostCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.Country)
    Public ReadOnly Property Country As String
        Get
            Return GetProperty(_CountryProperty)
        End Get
    End Property

    Private Shared ReadOnly _AddressTypeProperty As PropertyInfo(Of AddressType) = RegisterProperty(Of AddressType)(Function(e) e.AddressType)
    Public ReadOnly Property AddressType As AddressType
        Get
            Return GetProperty(_AddressTypeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Set only when Child_Fetch reads a row. While it stays False, Id is 0 and the text properties
    ''' keep their defaults.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid As Boolean
        Get
            Return _isValid
        End Get
    End Property

    ''' <summary>
    ''' The layout is Street, Suburb, "State, PostCode" and Country, one per line. For example, "1
    ''' Main St", "Eastwood", "NSW", "2122", "Australia" gives four lines ending "NSW, 2122" then
    ''' "Australia". When every field is empty, only the line breaks and ", " remain, which strip
    ''' and trim down to ",", so an empty string is returned.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim str As String

        str = String.Format("{1}{0}{2}{0}{3}, {4}{0}{5}", vbCrLf, Street, Suburb, State, PostCode, Country)

        If str.Replace(vbCrLf, "").Trim = "," Then
            str = ""
        End If

        Return str

    End Function

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Unlike Address.GetObject, this always fetches, even for a parent id of zero or less. In that
    ''' case IsValid is normally False.
    ''' </summary>
    Friend Shared Function GetObject(ByVal parentId As Integer, ByVal addressType As AddressType) As AddressDetailInfo

        Return DataPortal.FetchChild(Of AddressDetailInfo)(parentId, addressType)

    End Function

    ''' <summary>
    ''' Same query as Address.Child_Fetch. Only the first row is read, and no rules are checked.
    ''' </summary>
    Private Sub Child_Fetch(ByVal parentId As Integer, ByVal addressType As AddressType)

        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @CustomerId AND {2} = @AddressTypeId",
                                                "[dr].[Address]",
                                                "CustomerId",
                                                "AddressTypeId")
                cmd.Parameters.AddWithValue("@CustomerId", parentId)
                cmd.Parameters.AddWithValue("@AddressTypeId", addressType)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                    With dr
                        If dr.Read Then
                            _isValid = True
                            LoadProperty(_IdProperty, dr.GetInteger("AddressId"))
                            LoadProperty(_AddressTypeProperty, addressType)
                            LoadProperty(_StreetProperty, dr.GetString("Street"))
                            LoadProperty(_SuburbProperty, dr.GetString("Suburb"))
                            LoadProperty(_StateProperty, dr.GetString("State"))
                            LoadProperty(_CountryProperty, dr.GetString("Country"))
                            LoadProperty(_PostCodeProperty, dr.GetString("PostCode"))
                        End If
                    End With
                End Using

            End Using
        End Using

    End Sub

End Class
End Namespace
