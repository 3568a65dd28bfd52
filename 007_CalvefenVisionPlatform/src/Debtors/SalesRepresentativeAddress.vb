' Holds the single physical address of a sales representative as a CSLA child object. It is
' created or fetched only through the Friend factories. Fetching reads from the parent's
' already-positioned data reader, not from its own query. Saves happen when the parent calls
' UpdateChildren: insert and update both run one merge procedure keyed by the parent's id.
' Deleting the address on its own is refused. Street and Country are required, and edits to the
' other address fields re-check Street's rules.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors

    <Serializable()>
    Public NotInheritable Class SalesRepresentativeAddress
        Inherits CalvefenGeneralBusinessBase(Of SalesRepresentativeAddress)
        Implements IAddress

#Region " Properties"

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Always reads the parent's Id rather than the registered field, so an address with no
        ''' parent, or with a parent that isn't a SalesRepresentative, reports 0.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return If(TryCast(Parent, SalesRepresentative)?.Id, 0)
            End Get
        End Property

        Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Street)

        <StringLength(255)>
        Public Property Street As String Implements IAddress.Street
            Get
                Return GetProperty(_StreetProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_StreetProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suburb)

        <StringLength(100)>
        Public Property Suburb As String Implements IAddress.Suburb
            Get
                Return GetProperty(_SuburbProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_SuburbProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.State)

        <StringLength(50)>
        Public Property State As String Implements IAddress.State
            Get
                Return GetProperty(_StateProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_StateProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostCode)

        <StringLength(25)>
        Public Property PostCode As String Implements IAddress.PostCode
            Get
                Return GetProperty(_PostCodeProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_PostCodeProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Country)

        <StringLength(50)>
        Public Property Country As String Implements IAddress.Country
            Get
                Return GetProperty(_CountryProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_CountryProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _AddressTypeProperty As PropertyInfo(Of AddressType) = RegisterProperty(Of AddressType)(Function(c) c.AddressType)

        Public ReadOnly Property AddressType As AddressType Implements IAddress.AddressType
            Get
                Return GetProperty(_AddressTypeProperty)
            End Get
        End Property

#End Region

#Region "Business Logic"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of IAddress)(AddressOf CommonRules.StreetRequired, _StreetProperty)
            ValidationRules.AddRule(Of IAddress)(AddressOf CommonRules.CountryRequired, _CountryProperty)

            ' Changing PostCode, Suburb, State or Country re-runs Street's rules, so the Street
            ' result stays current when the other parts of the address are edited.
            ValidationRules.AddDependentProperty(_PostCodeProperty, _StreetProperty)
            ValidationRules.AddDependentProperty(_SuburbProperty, _StreetProperty)
            ValidationRules.AddDependentProperty(_StateProperty, _StreetProperty)
            ValidationRules.AddDependentProperty(_CountryProperty, _StreetProperty)
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' IEditableObject is disabled so data-binding edit calls don't open edit levels on this
        ''' child by themselves.
        ''' </summary>
        Private Sub New()
            ' prevent public scope
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' The reader must already be on the parent's row; this reads the current row and doesn't
        ''' advance it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal addrType As AddressType, edr As ExtendedSafeDataReader) As SalesRepresentativeAddress
            Return DataPortal.FetchChild(Of SalesRepresentativeAddress)(addrType, edr)
        End Function

        ''' <summary>
        ''' A parent id of 0 or less, as for an unsaved representative, creates a blank child of the
        ''' given type; any positive id fetches the stored address.
        ''' </summary>
        Friend Shared Function GetObject(ByVal parentId As Integer, ByVal addrType As AddressType) As SalesRepresentativeAddress
            If parentId <= 0 Then
                Return DataPortal.CreateChild(Of SalesRepresentativeAddress)(addrType)
            End If

            Return DataPortal.FetchChild(Of SalesRepresentativeAddress)(parentId, addrType)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Sets the address type given by the factory and an id from GetNextId, then lets the base
        ''' class finish creating the child.
        ''' </summary>
        Private Overloads Sub Child_Create(addrType As AddressType)
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_AddressTypeProperty, addrType)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Reads address columns from the parent's row; Id isn't loaded because the getter takes it
        ''' from the parent.
        ''' </summary>
        Protected Overloads Sub Child_Fetch(addrType As AddressType, edr As ExtendedSafeDataReader)
            LoadProperty(_AddressTypeProperty, addrType)
            LoadProperty(_StreetProperty, edr.GetString("Street"))
            LoadProperty(_SuburbProperty, edr.GetString("Suburb"))
            LoadProperty(_StateProperty, edr.GetString("State"))
            LoadProperty(_CountryProperty, edr.GetString("Country"))
            LoadProperty(_PostCodeProperty, edr.GetString("PostCode"))
        End Sub

        ''' <summary>
        ''' The parent passes itself in through UpdateChildren, so its Id has already been updated
        ''' by its own merge when this runs.
        ''' </summary>
        Protected Overloads Sub Child_Insert(salesRep As SalesRepresentative)
            DoInsertUpdate(salesRep)
        End Sub

        Protected Overloads Sub Child_Update(salesRep As SalesRepresentative)
            DoInsertUpdate(salesRep)
        End Sub

        ''' <summary>
        ''' A standard address can't be removed on its own; any attempt to delete it as a child
        ''' throws.
        ''' </summary>
        Protected Overrides Sub Child_DeleteSelf()
            Throw New InvalidProgramException("Cannot delete a standard address")
        End Sub

        Private Overloads Sub DoInsertUpdate(salesRep As SalesRepresentative)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[mergeSalesRepresentativeAddress]"

                    ' BypassPropertyChecks lets the property reads and the id load below skip
                    ' CSLA's per-property authorization and rule checks.
                    Using BypassPropertyChecks
                        ' Stores the parent's current id in the field after the parent's merge;
                        ' the value written as the key also comes from the parent.
                        LoadProperty(_IdProperty, salesRep.Id)
                        cmd.Parameters.AddWithValue("@SalesRepresentativeId", salesRep.Id)
                        cmd.Parameters.AddWithValue("@Street", Street)
                        cmd.Parameters.AddWithValue("@State", State)
                        cmd.Parameters.AddWithValue("@PostCode", PostCode)
                        cmd.Parameters.AddWithValue("@Suburb", Suburb)
                        cmd.Parameters.AddWithValue("@Country", Country)
                        cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
