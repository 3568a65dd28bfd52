' Defines an email participant of an activity and the list that holds an activity's participants.
' A participant is a bare address, or is linked to one customer or one supplier whose code and
' name are copied in by business rules. Creation runs through the data portal into a matching
' Child_Create overload, loading rows uses Child_Fetch, and saving calls one merge stored
' procedure that writes back the row id. The IsStored flag is shared state: when it is set, the
' party checks and the code/description refresh are skipped and the party ids cannot be written.
' The list loads rows from a shared reader and clears itself one item at a time.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exceptions
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Validation

Namespace ContactManagement.Transaction

    ''' <summary>
    ''' An email participant of an activity, held as a child object inside ActivityContactList and
    ''' saved through its parent.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ActivityContact
        Inherits CalvefenBusinessBase(Of ActivityContact)

        ''' <summary>
        ''' Registered property metadata; every accessor and Child_Create or Child_Fetch method
        ''' reads and writes through these, so each field has exactly one key.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CustomerId)
        Private Shared ReadOnly _SupplierIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SupplierId)
        ''' <summary>
        ''' Code and Description have no public setters; they are set only by LoadProperty, in
        ''' creation, fetch and the UpdateCodeDescription rule.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Nullable because a fetched row may have no recipient type and a contact made with only
        ''' an address gets none.
        ''' </summary>
        Private Shared ReadOnly _RecipientTypeProperty As PropertyInfo(Of Nullable(Of EmailRecipientType)) = RegisterProperty(Of Nullable(Of EmailRecipientType))(Function(c) c.RecipientType)
        Private Shared ReadOnly _EmailAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.EmailAddress)
        Private Shared ReadOnly _PositionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Position)
        Private Shared ReadOnly _ContactNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ContactName)
        ''' <summary>
        ''' When True, the party checks and the code/description refresh skip this contact and both
        ''' party ids become read-only.
        ''' </summary>
        Private Shared ReadOnly _IsStoredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsStored)
        ''' <summary>
        ''' Cached lookup objects behind the private CustomerDetails and SupplierDetails properties,
        ''' refreshed when the matching id changes.
        ''' </summary>
        Private Shared ReadOnly _CustomerDetailsProperty As PropertyInfo(Of CustomerDetailInfo) = RegisterProperty(Of CustomerDetailInfo)(Function(c) c.CustomerDetails)
        Private Shared ReadOnly _SupplierDetailsProperty As PropertyInfo(Of SupplierDetailInfo) = RegisterProperty(Of SupplierDetailInfo)(Function(c) c.SupplierDetails)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public Property CustomerId As Integer
            Get
                Return GetProperty(_CustomerIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CustomerIdProperty, value)
            End Set
        End Property

        Public Property SupplierId As Integer
            Get
                Return GetProperty(_SupplierIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SupplierIdProperty, value)
            End Set
        End Property

        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Public Property RecipientType As Nullable(Of EmailRecipientType)
            Get
                Return GetProperty(_RecipientTypeProperty)
            End Get
            Set(ByVal value As Nullable(Of EmailRecipientType))
                SetProperty(_RecipientTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The length and pattern attributes limit what may be assigned; an address of more than
        ''' 100 characters or one not matching the shared pattern fails validation.
        ''' </summary>
        <StringLength(100), _
         RegularExpression(RegExPatterns.Email)>
        Public Property EmailAddress As String
            Get
                Return GetProperty(_EmailAddressProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_EmailAddressProperty, value)
            End Set
        End Property

        <StringLength(25)>
        Public Property Position As String
            Get
                Return GetProperty(_PositionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PositionProperty, value)
            End Set
        End Property

        <StringLength(110)>
        Public Property ContactName As String
            Get
                Return GetProperty(_ContactNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ContactNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Customer wins when both ids are non-zero, which only direct loading can cause because
        ''' CanWriteProperty keeps the setters exclusive; Nothing means a bare address.
        ''' </summary>
        Public ReadOnly Property PartyType As Nullable(Of PartyType)
            Get
                If CustomerId <> 0 Then
                    Return Core.Enumerations.PartyType.Customer

                ElseIf SupplierId <> 0 Then
                    Return Core.Enumerations.PartyType.Supplier

                Else
                    Return Nothing

                End If

            End Get
        End Property

        ''' <summary>
        ''' Prefers the contact name, then "Code (Description)", then the address; for example Code
        ''' "C01", Description "Acme" and no name gives "C01 (Acme)".
        ''' </summary>
        Public ReadOnly Property PrimaryDisplay As String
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
        ''' Returns "Code (Description)" only when both a code and a contact name exist, the case
        ''' where PrimaryDisplay shows the name and the party would otherwise be hidden.
        ''' </summary>
        Public ReadOnly Property PartyDisplay As String
            Get
                If String.IsNullOrEmpty(Code) OrElse String.IsNullOrEmpty(ContactName) Then
                    Return String.Empty
                Else
                    Return String.Format("{0} ({1})", Code, Description)
                End If
            End Get
        End Property

        Public ReadOnly Property IsStored As Boolean
            Get
                Return GetProperty(_IsStoredProperty)

            End Get
        End Property


        Private ReadOnly Property CustomerDetails As CustomerDetailInfo
            Get
                ' Fetches again when nothing is cached or the cached Id differs, so changing
                ' CustomerId from 5 to 7 makes the next read load customer 7; callers only read
                ' this when CustomerId is non-zero.
                If Not FieldManager.FieldExists(_CustomerDetailsProperty) OrElse Me.ReadProperty(_CustomerDetailsProperty).Id <> CustomerId Then
                    LoadProperty(_CustomerDetailsProperty, Debtors.CustomerDetailInfo.GetObject(CustomerId))
                End If
                Return GetProperty(_CustomerDetailsProperty)
            End Get
        End Property

        Private ReadOnly Property SupplierDetails As SupplierDetailInfo
            Get
                ' Same refresh-on-id-change cache as CustomerDetails, keyed on SupplierId.
                If Not FieldManager.FieldExists(_SupplierDetailsProperty) OrElse Me.ReadProperty(_SupplierDetailsProperty).Id <> SupplierId Then
                    LoadProperty(_SupplierDetailsProperty, Creditors.SupplierDetailInfo.GetObject(SupplierId))
                End If
                Return GetProperty(_SupplierDetailsProperty)
            End Get
        End Property


        ''' <summary>
        ''' Builds the full label: a bare address with no party type, "&lt;address&gt;" when a party
        ''' type exists but no code or name, "Name &lt;address&gt;" with only a name, and "Code
        ''' (Description) - Name &lt;address&gt;" when both exist.
        ''' </summary>
        Public Overrides Function ToString() As String
            If String.IsNullOrEmpty(Code) AndAlso String.IsNullOrEmpty(ContactName) AndAlso Not PartyType.HasValue Then
                Return String.Format("{0}", EmailAddress)
            End If
            If String.IsNullOrEmpty(Code) AndAlso String.IsNullOrEmpty(ContactName) Then
                Return String.Format("<{0}>", EmailAddress)
            ElseIf String.IsNullOrEmpty(Code) Then
                Return String.Format("{0} <{1}>", ContactName, EmailAddress)
            ElseIf String.IsNullOrEmpty(ContactName) Then
                ' A NUL character is added at the end only when the party type, taken as Customer
                ' if absent, has the numeric value 0; otherwise nothing is added.
                Return String.Format("{0} ({1}) <{2}>{3}", Code, Description, EmailAddress, If(PartyType.GetValueOrDefault(Core.Enumerations.PartyType.Customer) = 0, vbNullChar, String.Empty))
            Else
                Return String.Format("{0} ({1}) - {2} <{3}>{4}", Code, Description, ContactName, EmailAddress, If(PartyType.GetValueOrDefault(Core.Enumerations.PartyType.Customer) = 0, vbNullChar, String.Empty))
            End If
        End Function

        ''' <summary>
        ''' Same choice of parts as ToString, without the address except when there is no code and
        ''' no name.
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
        ''' Keeps the two party ids exclusive: CustomerId is writable only while SupplierId is 0 and
        ''' the contact is not stored, and the reverse for SupplierId. All other properties use the
        ''' base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_CustomerIdProperty.Name) Then
                Return Not IsStored AndAlso SupplierId = 0
            End If
            If propertyName.Equals(_SupplierIdProperty.Name) Then
                Return Not IsStored AndAlso CustomerId = 0
            End If
            Return MyBase.CanWriteProperty(propertyName)

        End Function


        ''' <summary>
        ''' The lower priority value runs first, so the customer and supplier checks at priority 0
        ''' come before the code and description refresh at priority 1 for the same property.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()


            ValidationRules.AddRule(Of ActivityContact)(AddressOf ValidateCustomer, _CustomerIdProperty, 0)
            ValidationRules.AddRule(Of ActivityContact)(AddressOf ValidateSupplier, _SupplierIdProperty, 0)
            ValidationRules.AddRule(Of ActivityContact)(AddressOf UpdateCodeDescription, _CustomerIdProperty, 1)
            ValidationRules.AddRule(Of ActivityContact)(AddressOf UpdateCodeDescription, _SupplierIdProperty, 1)

        End Sub

        Private Shared Function ValidateCustomer(ByVal target As ActivityContact, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Stored contacts and contacts with no customer always pass; only a newly chosen
            ' customer is checked.
            If target.IsStored OrElse target.CustomerId = 0 Then Return True

            ' IsValid is checked before Active, so an invalid customer reports "not valid" even if
            ' it is also inactive.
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

        Private Shared Function ValidateSupplier(ByVal target As ActivityContact, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Mirrors ValidateCustomer for suppliers, including the early pass for stored contacts
            ' and a zero id.
            If target.IsStored OrElse target.SupplierId = 0 Then Return True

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
        ''' Used as a rule only for its side effect; it always returns True so it never breaks
        ''' validation. It copies the party's code and name into Code and Description.
        ''' </summary>
        Private Shared Function UpdateCodeDescription(ByVal target As ActivityContact, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.IsStored Then Return True

            ' With no party both are cleared; otherwise the supplier is used only when CustomerId
            ' is 0, so the customer takes precedence, as in PartyType.
            If target.CustomerId = 0 AndAlso target.SupplierId = 0 Then
                ' LoadProperty is used because Code and Description have no setters, and it avoids
                ' another round of rules while a rule is running.
                target.LoadProperty(_CodeProperty, String.Empty)
                target.LoadProperty(_DescriptionProperty, String.Empty)
            ElseIf target.CustomerId = 0 Then
                target.LoadProperty(_CodeProperty, target.SupplierDetails.Code)
                target.LoadProperty(_DescriptionProperty, target.SupplierDetails.Name)

            Else
                target.LoadProperty(_CodeProperty, target.CustomerDetails.Code)
                target.LoadProperty(_DescriptionProperty, target.CustomerDetails.Name)

            End If
            Return True

        End Function

#Region " Factory Methods "

        ''' <summary>
        ''' Private so that instances come only from the factory methods through the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Each NewObject overload reaches the Child_Create overload with the same argument types;
        ''' the Friend ones are used by the list.
        ''' </summary>
        Friend Shared Function NewObject(EmailAddress As String) As ActivityContact
            Return DataPortal.CreateChild(Of ActivityContact)(EmailAddress)
        End Function

        Friend Shared Function NewObject(EmailAddress As String, RecipientType As EmailRecipientType) As ActivityContact
            Return DataPortal.CreateChild(Of ActivityContact)(EmailAddress, RecipientType)
        End Function

        Public Shared Function NewObject(contact As Common.EmailContact, recipientType As EmailRecipientType) As ActivityContact
            Return DataPortal.CreateChild(Of ActivityContact)(contact, recipientType)
        End Function
        Public Shared Function NewObject(edr As ExtendedSafeDataReader, recipientType As EmailRecipientType) As ActivityContact
            Return DataPortal.CreateChild(Of ActivityContact)(edr, recipientType)
        End Function

        ''' <summary>
        ''' Each row of the reader becomes one contact through Child_Fetch; the reader must already
        ''' be on that row.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As ActivityContact
            Return DataPortal.FetchChild(Of ActivityContact)(edr)
        End Function

        Private Overloads Sub Child_Create(EmailAddress As String)

            ' A new contact gets a temporary id from GetNextId; DoInsertUpdate replaces it with
            ' the id returned by the stored procedure.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_EmailAddressProperty, EmailAddress)
            LoadProperty(_IsStoredProperty, False)
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(EmailAddress As String, recipientType As EmailRecipientType)

            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_EmailAddressProperty, EmailAddress)
            LoadProperty(_IsStoredProperty, False)
            LoadProperty(_RecipientTypeProperty, recipientType)
            MyBase.Child_Create()
        End Sub
        ''' <summary>
        ''' Copies every field from an existing contact, including its IsStored flag. Id is not
        ''' loaded, so it keeps the default 0 until a save returns one.
        ''' </summary>
        Private Overloads Sub Child_Create(contact As Common.EmailContact, recipientType As EmailRecipientType)

            With contact
                LoadProperty(_SupplierIdProperty, .SupplierId)
                LoadProperty(_CustomerIdProperty, .CustomerId)
                LoadProperty(_CodeProperty, .Code)
                LoadProperty(_DescriptionProperty, .Description)
                LoadProperty(_ContactNameProperty, .ContactName)
                LoadProperty(_EmailAddressProperty, .EmailAddress)
                LoadProperty(_RecipientTypeProperty, recipientType)
                LoadProperty(_PositionProperty, .Position)
                LoadProperty(_IsStoredProperty, .IsStored)
            End With
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(edr As ExtendedSafeDataReader, recipientType As EmailRecipientType)

            ' Fills a new contact from a reader row. The description comes from the "Name" column,
            ' and IsStored is forced to False, so the party rules apply.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_SupplierIdProperty, edr.GetInteger("SupplierId"))
            LoadProperty(_CustomerIdProperty, edr.GetInteger("CustomerId"))
            LoadProperty(_CodeProperty, edr.GetString("Code"))
            LoadProperty(_DescriptionProperty, edr.GetString("Name"))
            LoadProperty(_ContactNameProperty, edr.GetString("ContactName"))
            LoadProperty(_EmailAddressProperty, edr.GetString("EmailAddress"))
            LoadProperty(_PositionProperty, edr.GetString("Position"))
            LoadProperty(_RecipientTypeProperty, recipientType)
            LoadProperty(_IsStoredProperty, False)
            MyBase.Child_Create()

        End Sub
        ''' <summary>
        ''' Loads a saved row using its real ActivityContactId. The recipient type may be null, and
        ''' IsStored is set to False whatever the row holds.
        ''' </summary>
        Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("ActivityContactId"))
            LoadProperty(_SupplierIdProperty, edr.GetInteger("SupplierId"))
            LoadProperty(_CustomerIdProperty, edr.GetInteger("CustomerId"))
            LoadProperty(_CodeProperty, edr.GetString("Code"))
            LoadProperty(_DescriptionProperty, edr.GetString("Name"))
            LoadProperty(_ContactNameProperty, edr.GetString("ContactName"))
            LoadProperty(_EmailAddressProperty, edr.GetString("EmailAddress"))
            LoadProperty(_PositionProperty, edr.GetString("Position"))
            LoadProperty(_RecipientTypeProperty, edr.GetNullableEnum(Of EmailRecipientType)("EmailRecipientTypeId"))
            LoadProperty(_IsStoredProperty, False)
        End Sub

#End Region


#Region " Data Access "

        ''' <summary>
        ''' Deletes the row by Id alone; the parent argument is needed only by the framework's call
        ''' signature.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(parent As Core.IHasId)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    ' The table and column names are fixed text, and only the id goes in as a
                    ' parameter.
                    cmd.CommandText = String.Format("DELETE FROM {0} WHERE {1} = @ActivityContactId", "[crm].[ActivityContact]", "ActivityContactId")
                    cmd.Parameters.AddWithValue("@ActivityContactId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update share one merge procedure, which chooses between the two from the id
        ''' passed in.
        ''' </summary>
        Private Overloads Sub Child_Insert(parent As Core.IHasId)
            Me.DoInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_Update(parent As Core.IHasId)
            Me.DoInsertUpdate(parent)
        End Sub

        Private Sub DoInsertUpdate(parent As Core.IHasId)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[mergeActivityContact]"
                    ' InputOutput sends the current id (temporary or real) and receives the stored
                    ' row's id, which is loaded back after execution.
                    cmd.Parameters.AddWithValue("@ActivityContactId", Id).Direction = ParameterDirection.InputOutput
                    ' The owning activity's id links this row to its parent.
                    cmd.Parameters.AddWithValue("@ActivityId", parent.Id)
                    cmd.Parameters.AddWithValue("@CustomerId", CustomerId)
                    cmd.Parameters.AddWithValue("@SupplierId", SupplierId)
                    cmd.Parameters.AddWithValue("@ContactName", ContactName)
                    cmd.Parameters.AddWithValue("@Position", Position)
                    cmd.Parameters.AddWithValue("@EmailAddress", EmailAddress)
                    ' A missing recipient type is sent as DBNull; otherwise the enum value is
                    ' sent, for example CC as 2.
                    cmd.Parameters.AddWithValue("@EmailRecipientTypeId", IIf(RecipientType.HasValue, RecipientType.GetValueOrDefault(), DBNull.Value))

                    cmd.ExecuteNonQuery()
                    LoadProperty(_IdProperty, DirectCast(cmd.Parameters("@ActivityContactId").Value, Integer))
                End Using
            End Using
        End Sub


#End Region


        ''' <summary>
        ''' Values start at 1 and count up, so CC is 2, BCC 3 and FROM 4; these numbers are what is
        ''' stored as EmailRecipientTypeId.
        ''' </summary>
        Public Enum EmailRecipientType
            [TO] = 1
            CC
            BCC
            [FROM]
        End Enum

    End Class


    ''' <summary>
    ''' The editable collection of an activity's contacts; it is a child list, filled from a reader
    ''' and saved with its parent.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ActivityContactList
        Inherits BusinessListBase(Of ActivityContactList, ActivityContact)


        ''' <summary>
        ''' Returns Nothing when the list has no parent or the parent does not implement IActivity.
        ''' </summary>
        Friend Function RootParent() As IActivity
            Return TryCast(Me.Parent, IActivity)
        End Function

        ''' <summary>
        ''' Used by data binding's add-new; the new contact starts with an empty address, which
        ''' validation then judges.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim item = ActivityContact.NewObject(String.Empty)
            Me.Add(item)
            Return item
        End Function


        Public Function AddNew(emailAddress As String) As ActivityContact
            Dim item = ActivityContact.NewObject(emailAddress)
            Me.Add(item)
            Return item
        End Function

        ''' <summary>
        ''' Removes from index 0 until the list is empty. Contacts that were fetched earlier go to
        ''' the framework's deleted list, so a save runs Child_DeleteSelf for each one.
        ''' </summary>
        Public Sub DeleteContacts()
            Do While Me.Count > 0
                Me.RemoveItem(0)
            Loop
        End Sub

#Region " Factory Methods "

        Friend Shared Function NewList() As ActivityContactList
            Return DataPortal.CreateChild(Of ActivityContactList)()
        End Function

        Friend Shared Function GetList(edr As ExtendedSafeDataReader) As ActivityContactList
            Return DataPortal.FetchChild(Of ActivityContactList)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' List change events are turned off while loading, so binding sees one reset instead of an
        ''' event per row. They are turned back on after the reader runs out; an exception here
        ''' would leave them off.
        ''' </summary>
        Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader)
            Me.RaiseListChangedEvents = False
            Do While edr.Read
                Me.Add(ActivityContact.GetObject(edr))
            Loop
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
