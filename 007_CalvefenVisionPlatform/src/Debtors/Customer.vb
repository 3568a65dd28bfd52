Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors

    ''' <summary>
    ''' Editable customer account: code, name, group and active flag, with its addresses, bank
    ''' account, delivery addresses, contacts, contracts, delivery methods and document options as
    ''' child objects saved with it.
    ''' </summary>
    <Serializable()> _
    Public Class Customer
        Inherits CalvefenBusinessBase(Of Customer)
        Implements IExtendedProperty

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
        Private Shared ReadOnly _GroupIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.GroupId)
        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        Private Shared ReadOnly _PhysicalAddressProperty As PropertyInfo(Of Address) = RegisterProperty(Of Address)(Function(c) c.PhysicalAddress)
        Private Shared ReadOnly _PostalAddressProperty As PropertyInfo(Of Address) = RegisterProperty(Of Address)(Function(c) c.PostalAddress)
        Private Shared ReadOnly _BankProperty As PropertyInfo(Of BankAccount) = RegisterProperty(Of BankAccount)(Function(c) c.Bank)
        Private Shared ReadOnly _DeliveryAddressesProperty As PropertyInfo(Of DeliveryAddressList) = RegisterProperty(Of DeliveryAddressList)(Function(c) c.DeliveryAddresses)
        Private Shared ReadOnly _ContactsProperty As PropertyInfo(Of ContactList) = RegisterProperty(Of ContactList)(Function(c) c.Contacts)
        Private Shared ReadOnly _ContractsProperty As PropertyInfo(Of CustomerContractList) = RegisterProperty(Of CustomerContractList)(Function(c) c.Contracts)
        Private Shared ReadOnly _CustomerDeliveryMethodsProperty As PropertyInfo(Of CustomerDeliveryMethodList) = RegisterProperty(Of CustomerDeliveryMethodList)(Function(c) c.CustomerDeliveryMethods)
        Private Shared ReadOnly _TransactionDocumentOptionsProperty As PropertyInfo(Of TransactionDocumentOptionList) = RegisterProperty(Of TransactionDocumentOptionList)(Function(c) c.TransactionDocumentOptions)
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties)

#Region "Properties"

        Public Overrides ReadOnly Property Id As Integer Implements IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Public Property Name As String
            Get
                Return GetProperty(_NameProperty)
            End Get
            Set(value As String)
                SetProperty(_NameProperty, value)
            End Set
        End Property

        Public Property GroupId As Integer
            Get
                Return GetProperty(_GroupIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_GroupIdProperty, value)
            End Set
        End Property

        Public Property IsActive As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IsActiveProperty, value)
            End Set
        End Property

        Public ReadOnly Property PhysicalAddress As Address
            Get
                Return GetProperty(_PhysicalAddressProperty)
            End Get
        End Property

        Public ReadOnly Property PostalAddress As Address
            Get
                Return GetProperty(_PostalAddressProperty)
            End Get
        End Property

        Public ReadOnly Property Bank As BankAccount
            Get
                Return GetProperty(_BankProperty)
            End Get
        End Property

        Public ReadOnly Property DeliveryAddresses As DeliveryAddressList
            Get
                Return GetProperty(_DeliveryAddressesProperty)
            End Get
        End Property

        Public ReadOnly Property Contacts As ContactList
            Get
                Return GetProperty(_ContactsProperty)
            End Get
        End Property

        Public ReadOnly Property Contracts As CustomerContractList
            Get
                Return GetProperty(_ContractsProperty)
            End Get
        End Property

        Public ReadOnly Property CustomerDeliveryMethods As CustomerDeliveryMethodList
            Get
                Return GetProperty(_CustomerDeliveryMethodsProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionDocumentOptions As TransactionDocumentOptionList
            Get
                Return GetProperty(_TransactionDocumentOptionsProperty)
            End Get
        End Property

        Public ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

#End Region

#Region "Validation"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, _CodeProperty)
            ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, _NameProperty)
        End Sub

#End Region

#Region "Creation"

        Private Sub New()
        End Sub

        Public Overloads Shared Function GetObject(code As String) As Customer
            Dim customerId = ScalarCommand.Execute(Of Integer?)(
                String.Format("SELECT {0} FROM {1} WHERE {2} = @Code", "CustomerId", "[dr].[Customer]", "Code"),
                "@Code", code)

            If customerId.HasValue Then
                Return GetObject(customerId.Value)
            Else
                Throw New DoesNotExistException(GetType(Customer))
            End If
        End Function

        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_IsActiveProperty, True)
            LoadChildren()
            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of Customer, Integer))
            Using con = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = con.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @CustomerId", "[dr].[Customer]", "CustomerId")
                    command.Parameters.AddWithValue("@CustomerId", criteria.Value)

                    Using rdr As New ExtendedSafeDataReader(command.ExecuteReader)
                        If rdr.Read Then
                            With rdr
                                LoadProperty(_IdProperty, .GetInteger("CustomerId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_NameProperty, .GetString("Name"))
                                LoadProperty(_GroupIdProperty, .GetInteger("GroupId"))
                                LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            End With
                        Else
                            Throw New DoesNotExistException(Me.GetType())
                        End If
                    End Using
                End Using

                LoadChildren()
            End Using
        End Sub

        ''' <summary>
        ''' A new customer (Id below zero) gets empty child lists.
        ''' </summary>
        Private Sub LoadChildren()
            LoadProperty(_PhysicalAddressProperty, Address.GetObject(Id, AddressType.Physical))
            LoadProperty(_PostalAddressProperty, Address.GetObject(Id, AddressType.Postal))
            LoadProperty(_BankProperty, BankAccount.GetObject(Id))
            LoadProperty(_DeliveryAddressesProperty, If(IsNew, DeliveryAddressList.NewList(), DeliveryAddressList.GetList(Id)))
            LoadProperty(_ContactsProperty, ContactList.GetList(ContactList.ContactType.Customer, Id))
            LoadProperty(_ContractsProperty, If(IsNew, CustomerContractList.NewList(), CustomerContractList.GetList(Id)))
            LoadProperty(_CustomerDeliveryMethodsProperty, CustomerDeliveryMethodList.GetList(If(IsNew, 0, Id)))
            LoadProperty(_TransactionDocumentOptionsProperty, TransactionDocumentOptionList.GetList(Me))
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(Customer).Name, If(IsNew, 0, Id)))
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of Customer, Integer))
            Using con = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)

                Using command = con.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[dr].[deleteCustomer]"
                    command.Parameters.AddWithValue("@CustomerId", criteria.Value)
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate()
            If Not IsNew AndAlso Not IsActive Then
                InactiveDeleteRule.CanMakeRecordInactive(GetType(Customer), Id, True)
            End If

            Using con = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = con.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[dr].[mergeCustomer]"

                    Dim paramId = command.Parameters.AddWithValue("@CustomerId", Id)
                    paramId.Direction = ParameterDirection.InputOutput
                    command.Parameters.AddWithValue("@Code", Code)
                    command.Parameters.AddWithValue("@Name", Name)
                    command.Parameters.AddWithValue("@GroupId", GroupId)
                    command.Parameters.AddWithValue("@IsActive", IsActive)

                    command.ExecuteNonQuery()
                    LoadProperty(_IdProperty, DirectCast(paramId.Value, Integer))

                    _LastModifiedDateTime = Now
                    _LastModifiedBy = Principal.CurrentPrincipal().UserName
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                    FieldManager.UpdateChildren(Me)
                    ApplicationLog.WriteEntry(Id, [GetType](), If(IsNew, ApplicationLogAction.Add, ApplicationLogAction.Edit))
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
