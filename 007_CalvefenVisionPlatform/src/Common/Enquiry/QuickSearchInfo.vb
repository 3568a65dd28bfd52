' A read-only CSLA child object holding one quick-search result. It is filled from two data
' readers: edr supplies object type, transaction type and business object full name, and qsdr
' supplies the search row (Id, Code, Description, PartyId) plus fallback type columns. Child_Fetch
' first settles the full name, object type and optional transaction type. It then matches the full
' name against known business object types to set the note type, reminder type and enquiry flag.
' CanAccess, CanEdit, CanDelete and DisplayName are computed on every read, so the permissions
' reflect the current principal at call time rather than at fetch.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Common.Enquiry
<Serializable()>
Public Class QuickSearchInfo
    Inherits CalvefenReadOnlyBase(Of QuickSearchInfo)

#Region " Attributes / properies "

    ''' <summary>
    ''' Overrides the base Id and is loaded from the qsdr "Id" column.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _NoteTypeProperty As PropertyInfo(Of Enumerations.NoteType) = RegisterProperty(Of Enumerations.NoteType)(Function(c) c.NoteType)
    Public ReadOnly Property NoteType() As Enumerations.NoteType
        Get
            Return GetProperty(_NoteTypeProperty)
        End Get
    End Property

    Private Shared ReadOnly _ReminderTypeProperty As PropertyInfo(Of Enumerations.ReminderType) = RegisterProperty(Of Enumerations.ReminderType)(Function(c) c.ReminderType)
    Public ReadOnly Property ReminderType() As Enumerations.ReminderType
        Get
            Return GetProperty(_ReminderTypeProperty)
        End Get
    End Property

    Public ReadOnly Property CanAccess() As Boolean
        Get
            ' A row with no object type, no transaction type and no full name is refused without
            ' consulting the principal. A transaction-only row (ObjectType None but
            ' TransactionType set) still goes on to the principal check below.
            If Me.ObjectType = Enumerations.ObjectType.None Then
                If Not Me.TransactionType.HasValue AndAlso String.IsNullOrWhiteSpace(Me.BusinessObjectFullName) Then Return False
            End If
            ' Edit permission alone also grants access, so a principal that may edit but not view
            ' an object still sees it as accessible.
            Return (Security.Principal.CurrentPrincipal.CanAccessObject(Me.BusinessObjectFullName) OrElse Security.Principal.CurrentPrincipal.CanEditObject(Me.BusinessObjectFullName))
        End Get
    End Property

    Public ReadOnly Property CanEdit() As Boolean
        Get
            ' Needs both edit permission and one of the fourteen object types listed. Rows loaded
            ' with ObjectType None, which includes every transaction-type row, are therefore never
            ' editable, whatever the principal allows.
            Return (Security.Principal.CurrentPrincipal.CanEditObject(Me.BusinessObjectFullName) AndAlso (Me.ObjectType = Enumerations.ObjectType.Account OrElse Me.ObjectType = Enumerations.ObjectType.Customer OrElse Me.ObjectType = Enumerations.ObjectType.Supplier OrElse Me.ObjectType = Enumerations.ObjectType.Product OrElse Me.ObjectType = Enumerations.ObjectType.Project OrElse Me.ObjectType = Enumerations.ObjectType.Job OrElse Me.ObjectType = Enumerations.ObjectType.FixedAsset OrElse Me.ObjectType = Enumerations.ObjectType.ServiceItem OrElse Me.ObjectType = Enumerations.ObjectType.ServiceRequest OrElse Me.ObjectType = Enumerations.ObjectType.ServiceModel OrElse Me.ObjectType = Enumerations.ObjectType.Meter OrElse Me.ObjectType = Enumerations.ObjectType.Campaign OrElse Me.ObjectType = Enumerations.ObjectType.StructuredProduct OrElse Me.ObjectType = Enumerations.ObjectType.Assembly))
        End Get
    End Property

    ''' <summary>
    ''' Set only by the Select in Child_Fetch: True for the full names matched there and False for
    ''' every other name, including an empty one.
    ''' </summary>
    Private Shared ReadOnly _CanEnquireProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanEnquire)
    Public ReadOnly Property CanEnquire() As Boolean
        Get
            Return GetProperty(_CanEnquireProperty)
        End Get
    End Property

    Public ReadOnly Property CanDelete() As Boolean
        Get
            ' Depends only on the principal's answer for the stored full name, with no object-type
            ' filter like the one CanEdit applies.
            Return Security.Principal.CurrentPrincipal.CanDeleteObject(Me.BusinessObjectFullName)
        End Get
    End Property

    Private Shared ReadOnly _BusinessObjectFullNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BusinessObjectFullName)
    Public ReadOnly Property BusinessObjectFullName() As String
        Get
            Return GetProperty(_BusinessObjectFullNameProperty)
        End Get
    End Property

    Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of Enumerations.ObjectType) = RegisterProperty(Of Enumerations.ObjectType)(Function(c) c.ObjectType)
    Public ReadOnly Property ObjectType() As Enumerations.ObjectType
        Get
            Return GetProperty(_ObjectTypeProperty)
        End Get
    End Property

    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType?) = RegisterProperty(Of Enumerations.TransactionType?)(Function(c) c.TransactionType)
    Public ReadOnly Property TransactionType() As Enumerations.TransactionType?
        Get
            Return GetProperty(_TransactionTypeProperty)
        End Get
    End Property

    Private Shared ReadOnly _DisplayNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DisplayName)
    Public ReadOnly Property DisplayName() As String
        Get
            ' A transaction type takes precedence over the object type. The enum member name is
            ' passed through ToFriendlyName. An object type whose underlying value is not above
            ' zero falls through to the literal "None".
            If TransactionType.HasValue Then
                Return TransactionType.ToString().ToFriendlyName()
            ElseIf ObjectType > 0 Then
                Return ObjectType.ToString().ToFriendlyName()
            End If
            Return "None"
        End Get
    End Property

    Private Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PartyId)
    Public ReadOnly Property PartyId() As Integer
        Get
            Return GetProperty(_PartyIdProperty)
        End Get
    End Property

#End Region

#Region " Private methods "

    ''' <summary>
    ''' Performs a case-insensitive linear scan of the reader's column names. Child_Fetch uses it
    ''' before reading optional qsdr type columns, so a reader without those columns drops to the
    ''' next branch instead of failing on a missing column.
    ''' </summary>
    Private Function FieldExists(ByVal edr As Data.ExtendedSafeDataReader, ByVal FieldName As String) As Boolean
        For i As Integer = 0 To edr.FieldCount - 1
            If edr.GetName(i).Equals(FieldName, StringComparison.InvariantCultureIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' The constructor is private, so instances come only through the data portal via GetObject.
    ''' </summary>
    Private Sub New()
        ' emrpty for CSLA
    End Sub

#End Region

#Region " Factory methods "

    ''' <summary>
    ''' Both readers must already be positioned on the matching row. FetchChild creates the instance
    ''' and passes the same two readers to Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As Data.ExtendedSafeDataReader, ByVal qsdr As Data.ExtendedSafeDataReader) As QuickSearchInfo
        Return DataPortal.FetchChild(Of QuickSearchInfo)(edr, qsdr)
    End Function

#End Region

#Region " Data access "

    Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader, ByVal qsdr As Data.ExtendedSafeDataReader)
        LoadProperty(_IdProperty, qsdr.GetInteger("Id"))
        LoadProperty(_CodeProperty, qsdr.GetString("Code"))
        ' Replace makes one non-overlapping pass, so only part of the extra spacing is removed.
        ' For example, "a" followed by four spaces and "b" becomes "a" with two spaces before "b",
        ' not one.
        LoadProperty(_DescriptionProperty, qsdr.GetString("Description").Replace("  ", " "))

        ' Sources are tried in a fixed order: edr object type (only when not None), edr
        ' transaction type, qsdr object type, qsdr transaction type, and finally empty values. The
        ' edr columns are read without FieldExists, so edr must always carry ObjectTypeId and
        ' TransactionTypeId. An edr ObjectTypeId equal to None falls through to the transaction
        ' check.
        If Not edr.IsDBNull("ObjectTypeId") AndAlso edr.GetEnum(Of Enumerations.ObjectType)("ObjectTypeId") <> Enumerations.ObjectType.None Then
            LoadProperty(_BusinessObjectFullNameProperty, edr.GetString("ObjectTypeFullName"))
            LoadProperty(_ObjectTypeProperty, edr.GetEnum(Of Enumerations.ObjectType)("ObjectTypeId"))
        ElseIf Not edr.IsDBNull("TransactionTypeId") Then
            LoadProperty(_BusinessObjectFullNameProperty, edr.GetString("ObjectTypeFullName"))
            ' The cast to IPropertyInfo selects the non-generic LoadProperty overload, which takes
            ' the value as Object, to store the plain enum into the nullable property.
            LoadProperty(CType(_TransactionTypeProperty, Csla.Core.IPropertyInfo), edr.GetEnum(Of Enumerations.TransactionType)("TransactionTypeId"))
            ' ObjectType is set explicitly to None so that CanEdit is False and DisplayName shows
            ' the transaction type.
            LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.None)
        ElseIf FieldExists(qsdr, "ObjectTypeId") AndAlso Not qsdr.IsDBNull("ObjectTypeId") Then
            LoadProperty(_BusinessObjectFullNameProperty, qsdr.GetString("ObjectTypeFullName"))
            LoadProperty(_ObjectTypeProperty, qsdr.GetEnum(Of Enumerations.ObjectType)("ObjectTypeId"))
        ElseIf FieldExists(qsdr, "TransactionTypeId") AndAlso Not qsdr.IsDBNull("TransactionTypeId") Then
            LoadProperty(_BusinessObjectFullNameProperty, qsdr.GetString("ObjectTypeFullName"))
            LoadProperty(CType(_TransactionTypeProperty, Csla.Core.IPropertyInfo), qsdr.GetEnum(Of Enumerations.TransactionType)("TransactionTypeId"))
            LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.None)
        Else
            ' With an empty full name, the Select below lands in Case Else, and CanAccess returns
            ' False when no transaction type is present.
            LoadProperty(_BusinessObjectFullNameProperty, String.Empty)
            LoadProperty(_TransactionTypeProperty, Nothing)
            LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.None)
        End If

        ' Matches against .NET type full names, so the stored full name must equal the type's
        ' FullName exactly. Product and Assembly share the product note and reminder types.
        ' ServiceRequest and ServiceModel can be enquired on but get no note or reminder type.
        Select Case BusinessObjectFullName
            Case GetType(Debtors.Customer).FullName
                LoadProperty(_NoteTypeProperty, Enumerations.NoteType.Customer)
                LoadProperty(_ReminderTypeProperty, Enumerations.ReminderType.Customer)
                LoadProperty(_CanEnquireProperty, True)
            Case GetType(Creditors.Supplier).FullName
                LoadProperty(_NoteTypeProperty, Enumerations.NoteType.Supplier)
                LoadProperty(_ReminderTypeProperty, Enumerations.ReminderType.Supplier)
                LoadProperty(_CanEnquireProperty, True)
            Case GetType(Inventory.Product).FullName, GetType(Inventory.Assembly).FullName
                LoadProperty(_NoteTypeProperty, Enumerations.NoteType.Product)
                LoadProperty(_ReminderTypeProperty, Enumerations.ReminderType.Product)
                LoadProperty(_CanEnquireProperty, True)
            Case GetType(GeneralLedger.Account).FullName
                LoadProperty(_NoteTypeProperty, Enumerations.NoteType.GeneralLedger)
                LoadProperty(_ReminderTypeProperty, Enumerations.ReminderType.GeneralLedger)
                LoadProperty(_CanEnquireProperty, True)
            Case GetType(JobCosting.Job).FullName
                LoadProperty(_NoteTypeProperty, Enumerations.NoteType.Job)
                LoadProperty(_ReminderTypeProperty, Enumerations.ReminderType.Job)
                LoadProperty(_CanEnquireProperty, True)
            Case GetType(GeneralLedger.Project).FullName
                LoadProperty(_NoteTypeProperty, Enumerations.NoteType.Project)
                LoadProperty(_ReminderTypeProperty, Enumerations.ReminderType.Project)
                LoadProperty(_CanEnquireProperty, True)
            Case GetType(FixedAssets.FixedAsset).FullName
                LoadProperty(_NoteTypeProperty, Enumerations.NoteType.FixedAsset)
                LoadProperty(_ReminderTypeProperty, Enumerations.ReminderType.FixedAsset)
                LoadProperty(_CanEnquireProperty, True)
            Case GetType(Service.ServiceItem).FullName
                LoadProperty(_NoteTypeProperty, Enumerations.NoteType.ServiceItem)
                LoadProperty(_ReminderTypeProperty, Enumerations.ReminderType.ServiceItem)
                LoadProperty(_CanEnquireProperty, True)
            Case GetType(Service.ServiceRequest).FullName
                LoadProperty(_NoteTypeProperty, Enumerations.NoteType.None)
                LoadProperty(_ReminderTypeProperty, Enumerations.ReminderType.None)
                LoadProperty(_CanEnquireProperty, True)
            Case GetType(ContactManagement.Campaign).FullName
                LoadProperty(_NoteTypeProperty, Enumerations.NoteType.Campaign)
                LoadProperty(_ReminderTypeProperty, Enumerations.ReminderType.Campaign)
                LoadProperty(_CanEnquireProperty, True)
            Case GetType(Inventory.StructuredProduct).FullName
                LoadProperty(_NoteTypeProperty, Enumerations.NoteType.StructuredProduct)
                LoadProperty(_ReminderTypeProperty, Enumerations.ReminderType.StructuredProduct)
                LoadProperty(_CanEnquireProperty, True)
            Case GetType(Service.ServiceModel).FullName
                LoadProperty(_NoteTypeProperty, Enumerations.NoteType.None)
                LoadProperty(_ReminderTypeProperty, Enumerations.ReminderType.None)
                LoadProperty(_CanEnquireProperty, True)
            Case Else
                LoadProperty(_NoteTypeProperty, Enumerations.NoteType.None)
                LoadProperty(_ReminderTypeProperty, Enumerations.ReminderType.None)
                LoadProperty(_CanEnquireProperty, False)
        End Select

        ' The IndexOutOfRangeException caught here is treated as a missing PartyId column in qsdr,
        ' which leaves PartyId at its default of zero. Any other exception still propagates.
        Try
            LoadProperty(_PartyIdProperty, qsdr.GetInteger("PartyId"))
        Catch ex As IndexOutOfRangeException
        End Try
    End Sub

#End Region

End Class
End Namespace
