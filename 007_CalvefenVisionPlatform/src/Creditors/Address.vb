' Holds one address of a given type belonging to a supplier, as a serializable CSLA child object.
' Instances come only through GetObject. When the parent id is not positive it creates a fresh
' child; otherwise it fetches the row that matches both supplier and address type. If no such row
' exists, the object falls back to a newly generated id. Validation requires a street and a
' country, and a priority-1 rule fills in a default country once a street is present. Inserts and
' updates share one stored-procedure call that writes the stored id back into the object, while
' deleting always throws.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.General
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation


Namespace Creditors
    <Serializable()> _
    Public Class Address
        Inherits CalvefenGeneralBusinessBase(Of Address)
        Implements Calvefen.Vision.Platform.Common.IAddress
        Implements Calvefen.Vision.Platform.Core.ICloneAsNew
#Region "Business Methods"


#Region " Properties "

        ''' <summary>
        ''' Id has no public setter. It is loaded from GetNextId, from the fetched AddressId or from
        ''' the stored procedure's output, and is reassigned by CloneAsNew.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(p) p.Id)
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Street)
        ''' <summary>
        ''' The street address (required)
        ''' </summary>
        <StringLength(255)> _
        Public Property Street() As String Implements Calvefen.Vision.Platform.Common.IAddress.Street
            Get
                Return GetProperty(_StreetProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_StreetProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Suburb)
        <StringLength(100)> _
        Public Property Suburb() As String Implements Calvefen.Vision.Platform.Common.IAddress.Suburb
            Get
                Return GetProperty(_SuburbProperty)
            End Get

            Set(ByVal value As String)
                SetProperty(_SuburbProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.State)
        <StringLength(50)> _
        Public Property State() As String Implements Calvefen.Vision.Platform.Common.IAddress.State
            Get
                Return GetProperty(_StateProperty)
            End Get

            Set(ByVal value As String)
                SetProperty(_StateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PostCode)
        <StringLength(25)> _
        Public Property PostCode() As String Implements Calvefen.Vision.Platform.Common.IAddress.PostCode
            Get
                Return GetProperty(_PostCodeProperty)
            End Get

            Set(ByVal value As String)
                SetProperty(_PostCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Country)
        <StringLength(50)> _
        Public Property Country() As String Implements Calvefen.Vision.Platform.Common.IAddress.Country
            Get
                Return GetProperty(_CountryProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CountryProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AddressTypeProperty As PropertyInfo(Of AddressType) = RegisterProperty(Of AddressType)(Function(p) p.AddressType)
        Public ReadOnly Property AddressType() As AddressType Implements Calvefen.Vision.Platform.Common.IAddress.AddressType
            Get
                Return GetProperty(_AddressTypeProperty)
            End Get
        End Property

#End Region

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            'Add street required rule
            ValidationRules.AddRule(Of Calvefen.Vision.Platform.Common.IAddress)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.StreetRequired, _StreetProperty)
            ValidationRules.AddRule(Of Calvefen.Vision.Platform.Common.IAddress)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.CountryRequired, _CountryProperty)

            ' This rule is registered against Street with priority 1, so it runs after the
            ' priority-0 rules for Street. Under CSLA's default processing, it is skipped when
            ' StreetRequired has already failed.
            ValidationRules.AddRule(Of Address)(AddressOf SetDefaultCountry, _StreetProperty, 1)

            'Add dependent properties for mult-column domain validation
            ValidationRules.AddDependentProperty(_PostCodeProperty, _StreetProperty)
            ' Each pair reruns the second property's rules when the first changes. Editing post
            ' code, suburb or state rechecks Street, which also reruns the default-country rule.
            ' Street and Country recheck each other, so a country cleared after the street was set
            ' is caught again.
            ValidationRules.AddDependentProperty(_SuburbProperty, _StreetProperty)
            ValidationRules.AddDependentProperty(_StateProperty, _StreetProperty)
            ValidationRules.AddDependentProperty(_StreetProperty, _CountryProperty)
            ValidationRules.AddDependentProperty(_CountryProperty, _StreetProperty)
        End Sub

        ''' <summary>
        ''' Reports a pass without doing anything while RuleState is nonzero or the street is empty.
        ''' Only a zero RuleState with a street entered delegates to the shared
        ''' CommonRules.SetDefaultCountry, whose result becomes the rule's result.
        ''' </summary>
        Private Shared Function SetDefaultCountry(ByVal target As Address, ByVal e As RuleArgs) As Boolean
            If target.RuleState <> 0 Then Return True
            ' In VB string comparison Nothing equals "", so a street that was never set is treated
            ' as empty here.
            If target.Street <> "" Then
                Return Calvefen.Vision.Platform.Validation.CommonRules.SetDefaultCountry(target, e)
            Else
                Return True 'Passed
            End If
        End Function
#Region " Data Access "

        ''' <summary>
        ''' Being private, the constructor leaves the data portal, through GetObject, as the only
        ''' way to build an instance.
        ''' </summary>
        Private Sub New()
            ' Require use of factory methods.
        End Sub

        ''' <summary>
        ''' A non-positive parentId means the supplier has no stored id yet, so there is nothing to
        ''' fetch. For example, parentId 0 creates a new child, while parentId 42 fetches supplier
        ''' 42's address of that type.
        ''' </summary>
        Friend Shared Function GetObject(ByVal parentId As Integer, ByVal addressType As AddressType) As Address
            If parentId <= 0 Then
                Return DataPortal.CreateChild(Of Address)(addressType)
            Else
                Return DataPortal.FetchChild(Of Address)(parentId, addressType)
            End If
        End Function

        ''' <summary>
        ''' The id comes from GetNextId before the base Child_Create runs, so the object already has
        ''' its id and type when the base create step runs.
        ''' </summary>
        Private Sub Child_Create(ByVal addressType As AddressType)
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_AddressTypeProperty, addressType)
            MyBase.Child_Create()
        End Sub

        Protected Overloads Sub Child_Fetch(ByVal parentId As Integer, ByVal addressType As AddressType)
            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' String.Format only inserts constant table and column names, while the
                    ' supplier id and address type travel as parameters.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SupplierId AND {2} = @AddressTypeId", "[cr].[Address]", "SupplierId", "AddressTypeId")
                    cmd.Parameters.AddWithValue("SupplierId", parentId)
                    cmd.Parameters.AddWithValue("AddressTypeId", addressType)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' If we have any results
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
                            ' With no stored row the object gets a generated id, like a created
                            ' one. The data portal still treats it as fetched, so a later save
                            ' reaches DoInsertUpdate through Child_Update, which issues the same
                            ' merge call an insert would.
                            LoadProperty(_IdProperty, GetNextId())
                            LoadProperty(_AddressTypeProperty, addressType)
                        End If
                    End Using
                    ' Rules are checked once after loading, in both branches, with the OnFetch
                    ' state.
                    CheckRules(ValidationRuleState.OnFetch)
                End Using
            End Using
        End Sub

        Protected Overloads Sub Child_Insert(ByVal parent As Supplier)
            DoInsertUpdate(parent)
        End Sub

        Protected Overloads Sub Child_Update(ByVal parent As Supplier)
            DoInsertUpdate(parent)
        End Sub

        ''' <summary>
        ''' Standard addresses cannot be removed as children, so any attempt to delete one throws.
        ''' </summary>
        Protected Overrides Sub Child_DeleteSelf()
            'Not required
            Throw New InvalidProgramException("Cannot delete a standard address")
        End Sub

        Private Sub DoInsertUpdate(ByVal parent As Supplier)
            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[mergeAddress]"

                    ' Property reads inside this block skip the per-property authorization checks
                    ' while the parameters are built.
                    Using BypassPropertyChecks
                        With cmd
                            ' @AddressId is sent with the current id and read back after
                            ' execution, which lets the stored procedure return the id it stored.
                            .Parameters.AddWithValue("@AddressId", Me.Id).Direction = ParameterDirection.InputOutput
                            .Parameters.AddWithValue("@AddressTypeId", Convert.ToInt32(Me.AddressType))
                            .Parameters.AddWithValue("@ParentType", AddressParentType.Supplier)
                            .Parameters.AddWithValue("@ParentId", parent.Id)
                            .Parameters.AddWithValue("@Street", Me.Street).Direction = ParameterDirection.Input
                            .Parameters.AddWithValue("@State", Me.State).Direction = ParameterDirection.Input
                            .Parameters.AddWithValue("@PostCode", Me.PostCode).Direction = ParameterDirection.Input
                            .Parameters.AddWithValue("@Suburb", Me.Suburb).Direction = ParameterDirection.Input
                            .Parameters.AddWithValue("@Country", Me.Country).Direction = ParameterDirection.Input

                            .ExecuteNonQuery()

                            ' Loading the returned id means later saves send the stored id rather
                            ' than the generated one.
                            LoadProperty(_IdProperty, Convert.ToInt32(.Parameters("@AddressId").Value))
                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Marking the clone new and giving it a fresh id stops a save of the copy from reusing the
        ''' source address's id. SetProperty, unlike LoadProperty, also runs the normal
        ''' property-change handling for the new id.
        ''' </summary>
        Private Sub ICloneAsNew_CloneAsNew() Implements ICloneAsNew.CloneAsNew
            Me.MarkNew()
            SetProperty(_IdProperty, GetNextId())
        End Sub


#End Region


#End Region

    End Class
End Namespace
