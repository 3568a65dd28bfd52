' Keeps one contact person for a customer, a supplier or a sale as a CSLA child object held in a
' ContactList, together with its list of transaction document options. It is built through
' NewObject and Child_Create or loaded through GetObject and Child_Fetch from a data reader, and
' it is saved with the stored procedures [cm].[mergeContact] for both insert and update and
' [cm].[deleteContact]. The contact type is passed into every data portal child method and picks
' which fetch branch runs and which root object the document rule reads. Two rules attached to
' Email stop statements or emailed transaction documents from being chosen when there is no email
' address.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports CSLA
Imports CSLA.Validation

Namespace Common

    <Serializable()> Public Class Contact 
        Inherits CalvefenGeneralBusinessBase(Of Contact)
        Implements ICloneAsNew

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Read-only to callers; it is set by LoadProperty on create, fetch, after the merge
        ''' procedure returns, and in CloneAsNew.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As Contact) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalutationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As Contact) c.Salutation)
        <StringLength(5)>
        Public Property Salutation() As String
            Get
                Return GetProperty(_SalutationProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_SalutationProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _FirstNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As Contact) c.FirstName)
        <Required>
        <StringLength(55)>
        Public Property FirstName() As String
            Get
                Return GetProperty(_FirstNameProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_FirstNameProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _LastNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As Contact) c.LastName)
        <Required>
        <StringLength(25)>
        Public Property LastName() As String
            Get
                Return GetProperty(_LastNameProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_LastNameProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As Contact) c.Telephone)
        <StringLength(25)>
        Public Property Telephone() As String
            Get
                Return GetProperty(_TelephoneProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_TelephoneProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _FaxProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As Contact) c.Fax)
        <StringLength(25)>
        Public Property Fax() As String
            Get
                Return GetProperty(_FaxProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_FaxProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As Contact) c.Mobile)
        <StringLength(25)>
        Public Property Mobile() As String
            Get
                Return GetProperty(_MobileProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_MobileProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As Contact) c.Email)
        <StringLength(100)>
        <RegularExpression(RegExPatterns.Email)>
        Public Property Email() As String
            Get
                Return GetProperty(_EmailProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_EmailProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _PositionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As Contact) c.Position)
        Public Property Position() As String
            Get
                Return GetProperty(_PositionProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_PositionProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' True for the first contact created in an empty list; otherwise it comes from the
        ''' database or stays False.
        ''' </summary>
        Private Shared ReadOnly _IsPrimaryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As Contact) c.IsPrimary)
        Public Property IsPrimary() As Boolean
            Get
                Return GetProperty(_IsPrimaryProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IsPrimaryProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Checked against Email by CanSendStatement; it is not read from the database for Sale
        ''' contacts, so there it stays False after a fetch.
        ''' </summary>
        Private Shared ReadOnly _SendStatementProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As Contact) c.SendStatement)
        Public Property SendStatement() As Boolean
            Get
                Return GetProperty(_SendStatementProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_SendStatementProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' This list will show the Suppliers Transaction document list of options
        ''' </summary>
        ''' <value>The documents.</value>
        Private Shared ReadOnly _TransactionDocumentsProperty As PropertyInfo(Of ContactTransactionDocumentOptionList) = RegisterProperty(Of ContactTransactionDocumentOptionList)(Function(c As Contact) c.TransactionDocuments)
        ''' <summary>
        ''' Read-only; the list is built on create and fetch for this contact and its type, and is
        ''' saved through FieldManager.UpdateChildren in DoInsertUpdate.
        ''' </summary>
        Public ReadOnly Property TransactionDocuments() As ContactTransactionDocumentOptionList
            Get
                Return GetProperty(_TransactionDocumentsProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Shared Methods "

#Region " ChildChangeHandler "

        ''' <summary>
        ''' A change inside the document list or one of its options would not otherwise count as a
        ''' change of this contact's TransactionDocuments property. Raising PropertyHasChanged for
        ''' it reruns its rules and, through the dependency set in AddBusinessRules, the Email
        ''' rules, so ticking an emailed document can break the Email rule at once.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As CSLA.Core.ChildChangedEventArgs)

            If (TypeOf (e.ChildObject) Is ContactTransactionDocumentOptionList Or TypeOf (e.ChildObject) Is ContactTransactionDocumentOption) Then
                PropertyHasChanged(_TransactionDocumentsProperty.Name)
            End If
            MyBase.OnChildChanged(e)
        End Sub

        ''' <summary>
        ''' CanSendTransactionDocument also reads the root parent's options, which this object does
        ''' not watch; this lets outside code rerun the check, and through the dependency the Email
        ''' rules, after those options change.
        ''' </summary>
        Public Sub RefreshDocumentOptionRule()
            ValidationRules.CheckRules(_TransactionDocumentsProperty.Name)
        End Sub

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Both rules are attached to Email, so a broken rule is shown against the Email field. The
        ''' dependencies make a change of SendStatement or of TransactionDocuments rerun the Email
        ''' rules as well.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of Contact)(AddressOf CanSendStatement, _EmailProperty)
            ValidationRules.AddDependentProperty(_SendStatementProperty, _EmailProperty)

            ValidationRules.AddRule(Of Contact)(AddressOf CanSendTransactionDocument, _EmailProperty)
            ValidationRules.AddDependentProperty(_TransactionDocumentsProperty, _EmailProperty)

        End Sub

        ''' <summary>
        ''' Fails only when SendStatement is True and Email is Nothing, empty or whitespace. For
        ''' example SendStatement True with Email "  " fails with the message below, while
        ''' SendStatement False with the same Email passes. The format of a non-blank address is
        ''' left to the RegularExpression attribute.
        ''' </summary>
        Private Shared Function CanSendStatement(ByVal target As Contact, ByVal e As RuleArgs) As Boolean

            If (target.SendStatement() AndAlso
                (String.IsNullOrWhiteSpace(target.Email))) Then
                e.Description = "Cannot send statement without a valid email address"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Sale contacts always pass. For other types the options are read from the root object of
        ''' the parent ContactList: a Debtors.Customer when the list type is Customer, otherwise a
        ''' Creditors.Supplier. A contact with no parent or no root parent passes, as does any
        ''' contact with a non-blank Email.
        ''' </summary>
        Private Shared Function CanSendTransactionDocument(ByVal target As Contact, ByVal e As RuleArgs) As Boolean
            If (target.Parent IsNot Nothing AndAlso (CType(target.Parent, ContactList)).ParentType = ContactList.ContactType.Sale) Then Return True

            Dim savedDisabledOptions As TransactionDocumentOptionList = Nothing

            If (target.Parent IsNot Nothing AndAlso (CType(target.Parent, ContactList)).RootParent IsNot Nothing) Then
                If ((CType(target.Parent, ContactList)).ParentType = ContactList.ContactType.Customer) Then
                    savedDisabledOptions = (CType((CType(target.Parent, ContactList)).RootParent, Debtors.Customer)).TransactionDocumentOptions
                Else
                    savedDisabledOptions = (CType((CType(target.Parent, ContactList)).RootParent, Creditors.Supplier)).TransactionDocumentOptions
                End If
            End If


            ' With a blank Email, each root option whose output method is Email or EmailPreview is
            ' matched by TransactionTypeId against this contact's documents. For example a root
            ' option with type 3 and output Email plus a contact document with type 3 fails; if
            ' only options with other output methods match, the rule passes.
            If (savedDisabledOptions IsNot Nothing AndAlso
                String.IsNullOrWhiteSpace(target.Email)) Then

                For Each [option] As TransactionDocumentOption In (From obj In savedDisabledOptions Where obj.OutputMethod = Enumerations.DocumentOutputMethod.EmailPreview OrElse obj.OutputMethod = Enumerations.DocumentOutputMethod.Email)
                    If (target.TransactionDocuments.Any(Function(obj) obj.TransactionTypeId = [option].TransactionTypeId)) Then
                        e.Description = "Cannot send selected transaction documents without a valid email address"
                        Return False
                    End If
                Next

            End If

            Return True
        End Function
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances come only from the factory methods below and the data portal.
        ''' </summary>
        Private Sub New()
            MyBase.DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' FetchChild hands the reader and the type on to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal contactType As ContactList.ContactType) As Contact
            Return DataPortal.FetchChild(Of Contact)(dr, contactType)
        End Function

        ''' <summary>
        ''' Passes Nothing as the list, so Child_Create does not make a contact built this way
        ''' primary and IsPrimary starts False.
        ''' </summary>
        Friend Shared Function NewObject(ByVal contactType As ContactList.ContactType) As Contact
            Return DataPortal.CreateChild(Of Contact)(contactType, Nothing)
        End Function

        Protected Overloads Sub Child_Create(ByVal contactType As ContactList.ContactType, ByVal list As ContactList)
            ' The first contact created for a list that is still empty becomes primary. Later
            ' contacts keep the default False. The list is passed in, as Parent is set only when
            ' the new contact is added to it.
            If (list IsNot Nothing AndAlso list.Count = 0) Then
                LoadProperty(_IsPrimaryProperty, True)
            End If

            ' The id given here is replaced by the value the merge procedure returns at the first
            ' save.
            LoadProperty(_IdProperty, GetNextId)
            ' The document list needs Me and the type, so it is built after the id is loaded.
            LoadProperty(_TransactionDocumentsProperty, ContactTransactionDocumentOptionList.GetList(Me, contactType))
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Reads columns by name from the current reader row. Supplier and Customer load the same
        ''' columns; Sale loads the same minus SendStatement, which keeps its default of False. A
        ''' type outside these three loads no fields, only the document list.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal contactType As ContactList.ContactType)
            With edr
                If contactType = ContactList.ContactType.Supplier Then
                    LoadProperty(_IdProperty, .GetInteger("ContactId"))
                    LoadProperty(_SalutationProperty, .GetString("Salutation"))
                    LoadProperty(_FirstNameProperty, .GetString("FirstName"))
                    LoadProperty(_LastNameProperty, .GetString("LastName"))
                    LoadProperty(_PositionProperty, .GetString("Position"))
                    LoadProperty(_EmailProperty, .GetString("Email"))
                    LoadProperty(_TelephoneProperty, .GetString("Telephone"))
                    LoadProperty(_FaxProperty, .GetString("Fax"))
                    LoadProperty(_MobileProperty, .GetString("Mobile"))
                    LoadProperty(_IsPrimaryProperty, .GetBoolean("IsPrimary"))
                    LoadProperty(_SendStatementProperty, .GetBoolean("SendStatement"))

                ElseIf (contactType = ContactList.ContactType.Customer) Then
                    LoadProperty(_IdProperty, .GetInteger("ContactId"))
                    LoadProperty(_SalutationProperty, .GetString("Salutation"))
                    LoadProperty(_FirstNameProperty, .GetString("FirstName"))
                    LoadProperty(_LastNameProperty, .GetString("LastName"))
                    LoadProperty(_PositionProperty, .GetString("Position"))
                    LoadProperty(_EmailProperty, .GetString("Email"))
                    LoadProperty(_TelephoneProperty, .GetString("Telephone"))
                    LoadProperty(_FaxProperty, .GetString("Fax"))
                    LoadProperty(_MobileProperty, .GetString("Mobile"))
                    LoadProperty(_IsPrimaryProperty, .GetBoolean("IsPrimary"))
                    LoadProperty(_SendStatementProperty, .GetBoolean("SendStatement"))

                ElseIf (contactType = ContactList.ContactType.Sale) Then
                    LoadProperty(_IdProperty, .GetInteger("ContactId"))
                    LoadProperty(_SalutationProperty, .GetString("Salutation"))
                    LoadProperty(_FirstNameProperty, .GetString("FirstName"))
                    LoadProperty(_LastNameProperty, .GetString("LastName"))
                    LoadProperty(_PositionProperty, .GetString("Position"))
                    LoadProperty(_EmailProperty, .GetString("Email"))
                    LoadProperty(_TelephoneProperty, .GetString("Telephone"))
                    LoadProperty(_FaxProperty, .GetString("Fax"))
                    LoadProperty(_MobileProperty, .GetString("Mobile"))
                    LoadProperty(_IsPrimaryProperty, .GetBoolean("IsPrimary"))
                End If

                ' Runs after the branch for any type, so the document list is built with the
                ' fields already loaded.
                LoadProperty(_TransactionDocumentsProperty, ContactTransactionDocumentOptionList.GetList(Me, contactType))
            End With
        End Sub

        ''' <summary>
        ''' Insert and update both go through the same merge procedure; DoInsertUpdate sends the
        ''' current Id in and reads the stored id back.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal contactType As ContactList.ContactType, ByVal parentId As Integer)
            DoInsertUpdate(contactType, parentId)
        End Sub

        Private Overloads Sub Child_Update(ByVal contactType As ContactList.ContactType, ByVal parentId As Integer)
            DoInsertUpdate(contactType, parentId)
        End Sub

        ''' <summary>
        ''' Deletes by the stored contact id and the contact type.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(ByVal contactType As ContactList.ContactType, ByVal ParentId As Integer)

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[deleteContact]"

                    cmd.Parameters.AddWithValue("@ContactId", ReadProperty(_IdProperty))
                    cmd.Parameters.AddWithValue("@ContactType", contactType)
                    cmd.ExecuteNonQuery()

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' merges the contact
        ''' </summary>
        ''' <param name="contactType">Type of the contact.</param>
        ''' <param name="ParentId">The parent id.</param>
        Private Sub DoInsertUpdate(ByVal contactType As ContactList.ContactType, ByVal ParentId As Integer)

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[mergeContact]"

                    ' InputOutput so the procedure can hand back the id of the stored row, which
                    ' is read after execution.
                    Dim paramId = New SqlClient.SqlParameter("@ContactId", SqlDbType.Int)
                    paramId.Direction = ParameterDirection.InputOutput
                    paramId.Value = Me.Id

                    ' Reads the fields for the parameters inside BypassPropertyChecks, so the
                    ' property getters' checks are skipped.
                    Using BypassPropertyChecks
                        With cmd
                            .Parameters.Add(paramId)
                            ' The type enumeration is sent as its integer value.
                            .Parameters.AddWithValue("@ContactType", Convert.ToInt32(contactType))

                            .Parameters.AddWithValue("@ParentId", ParentId)
                            .Parameters.AddWithValue("@Salutation", Salutation)
                            .Parameters.AddWithValue("@FirstName", FirstName)
                            .Parameters.AddWithValue("@LastName", LastName)
                            .Parameters.AddWithValue("@Position", Position)
                            .Parameters.AddWithValue("@Telephone", Telephone)
                            .Parameters.AddWithValue("@Mobile", Mobile)
                            .Parameters.AddWithValue("@Fax", Fax)
                            .Parameters.AddWithValue("@Email", Email)
                            .Parameters.AddWithValue("@IsPrimary", IsPrimary)
                            .Parameters.AddWithValue("@SendStatement", SendStatement)

                            .ExecuteNonQuery()

                            ' Loaded before UpdateChildren so the document list, which is saved
                            ' with Me, sees the stored id and not the temporary one.
                            LoadProperty(_IdProperty, Convert.ToInt32(paramId.Value))

                            ' Passes the type on to the children's save methods.
                            FieldManager.UpdateChildren(Me, contactType)
                        End With
                    End Using

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' MarkNew makes the next save go through Child_Insert, and a fresh id keeps the copy from
        ''' sharing the original's id.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            MarkNew()
            LoadProperty(_IdProperty, GetNextId)
        End Sub

#End Region

#End Region

    End Class

End Namespace
