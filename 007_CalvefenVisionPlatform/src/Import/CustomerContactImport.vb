' Holds one customer contact for an import, built on ImportBusinessBase and the CSLA
' managed-property model: each field is registered once as a shared PropertyInfo and read or
' written through GetProperty, SetProperty and LoadProperty. GetCustomerContact sends a code
' through the data portal to DataPortal_Fetch. The fetch does one of three things: it loads the
' matching row of the CustomerContactExport view, builds a blank new contact for code "0", or
' keeps an unknown code and flags the object new. RecordIsNotFound, registered on Code in
' AddBusinessRules, then reports an error for a new object whose code is not "0". Once a contact
' is not new, CanWriteProperty blocks changes to Customer.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Csla.Validation

Namespace Import

  ''' <summary>
  ''' Serializable lets the CSLA data portal copy the object between client and server; the type
  ''' description provider is bound to this class through its generic argument.
  ''' </summary>
  <Serializable()> _
  <System.ComponentModel.TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of CustomerContactImport)))> _
Public Class CustomerContactImport
    Inherits ImportBusinessBase(Of CustomerContactImport)

#Region " Business Methods "

#Region " State Fields "
    ''' <summary>
    ''' RegisterProperty takes each name from its lambda, so _CustomerProperty.Name is "Customer",
    ''' which is the name CanWriteProperty compares against; every field here must stay paired with
    ''' exactly one property of the same type.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Customer)
    Private Shared ReadOnly _SalutationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Salutation)
    Private Shared ReadOnly _FirstNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FirstName)
    Private Shared ReadOnly _LastNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastName)
    Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)
    Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone)
    Private Shared ReadOnly _FaxProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Fax)
    Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mobile)
    Private Shared ReadOnly _PositionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Position)
    ''' <summary>
    ''' The Boolean fields default to False, so on the create path every flag stays False until the
    ''' import sets it.
    ''' </summary>
    Private Shared ReadOnly _IsPrimaryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsPrimary)
    Private Shared ReadOnly _SendStatementProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SendStatement)
    Private Shared ReadOnly _SalesQuoteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SalesQuote)
    Private Shared ReadOnly _SalesOrderProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SalesOrder)
    Private Shared ReadOnly _SalesDeliveryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SalesDelivery)
    Private Shared ReadOnly _SalesInvoiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SalesInvoice)
    Private Shared ReadOnly _SalesReturnProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SalesReturn)
    Private Shared ReadOnly _SalesCreditProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SalesCredit)
    Private Shared ReadOnly _PaymentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Payment)
    Private Shared ReadOnly _ReceiptProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Receipt)
    Private Shared ReadOnly _JobCostedInvoiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobCostedInvoice)
    Private Shared ReadOnly _JobCreditProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobCredit)
    Private Shared ReadOnly _JobEstimateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobEstimate)
    Private Shared ReadOnly _JobPreInvoiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobPreInvoice)
    Private Shared ReadOnly _ServiceQuoteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceQuote)
#End Region

#Region " Properties "

    ''' <summary>
    ''' Id has no setter; it is only set through LoadProperty, to the view's Code column on fetch
    ''' and to 0 on create.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Code is computed rather than stored, and any Integer Id formats to at most 11 characters
    ''' ("-2147483648"), well inside the 25-character limit.
    ''' </summary>
    <IgnoreForUpdate()> _
    <RequiredForNew()> _
    <RequiredForUpdate()> _
    <StringLength(25)> _
    <ImportProperty("@Code")> _
    Public ReadOnly Property Code() As String
        Get
            ' Code is derived from Id and is not stored separately. For example, Id 42 gives "42",
            ' and a new contact with Id 0 gives "0", which is the value RecordIsNotFound checks
            ' for. Changing the Id format would change that comparison. A fetched code that is not
            ' a number is kept as it is.
            If FetchCode IsNot Nothing Then Return FetchCode
            Return String.Format("{0}", GetProperty(_IdProperty))
        End Get
    End Property

    ''' <summary>
    ''' Customer is required for new contacts and, through CanWriteProperty, writable only while the
    ''' object is new; until set, a new contact holds the Integer default 0.
    ''' </summary>
    <RequiredForNew()> _
    <IgnoreForUpdate()> _
    <ImportProperty("@CustomerId", "Calvefen.Vision.WinUI.Controls.RepositoryItemCustomerLookUpEdit")> _
    Public Property Customer() As Integer
        Get
            Return GetProperty(_CustomerProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_CustomerProperty, value)
        End Set
    End Property

    <ImportProperty("@Salutation")> _
    <StringLength(5)> _
    Public Property Salutation() As String
        Get
            Return GetProperty(_SalutationProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SalutationProperty, value)
        End Set
    End Property

    <ImportProperty("@FirstName")> _
    <RequiredForNew()> _
    <StringLength(55)> _
    Public Property FirstName() As String
        Get
            Return GetProperty(_FirstNameProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_FirstNameProperty, value)
        End Set
    End Property

    <ImportProperty("@LastName")> _
    <RequiredForNew()> _
    <StringLength(25)> _
    Public Property LastName() As String
        Get
            Return GetProperty(_LastNameProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_LastNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Email must match the shared RegExPatterns.Email pattern and also stay within 100 characters.
    ''' </summary>
    <ImportProperty("@Email")> _
    <RegularExpression(RegExPatterns.Email)> _
    <StringLength(100)> _
    Public Property Email() As String
        Get
            Return GetProperty(_EmailProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_EmailProperty, value)
        End Set
    End Property

    <ImportProperty("@Telephone")> _
    <StringLength(25)> _
    Public Property Telephone() As String
        Get
            Return GetProperty(_TelephoneProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_TelephoneProperty, value)
        End Set
    End Property

    <ImportProperty("@Fax")> _
    <StringLength(25)> _
    Public Property Fax() As String
        Get
            Return GetProperty(_FaxProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_FaxProperty, value)
        End Set
    End Property

    <ImportProperty("@Mobile")> _
    <StringLength(25)> _
    Public Property Mobile() As String
        Get
            Return GetProperty(_MobileProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_MobileProperty, value)
        End Set
    End Property

    <ImportProperty("@Position")> _
    <StringLength(25)> _
    Public Property Position() As String
        Get
            Return GetProperty(_PositionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_PositionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' IsPrimary and SendStatement are the only Boolean flags marked RequiredForNew; the document
    ''' flags below carry no required attribute.
    ''' </summary>
    <RequiredForNew()> _
    <ImportProperty("@IsPrimary")> _
    Public Property IsPrimary() As Boolean
        Get
            Return GetProperty(_IsPrimaryProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_IsPrimaryProperty, value)
        End Set
    End Property

    <RequiredForNew()> _
    <ImportProperty("@SendStatement")> _
    Public Property SendStatement() As Boolean
        Get
            Return GetProperty(_SendStatementProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_SendStatementProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This flag and every one after it are marked as Secondary in their ImportProperty attribute,
    ''' unlike the contact fields above.
    ''' </summary>
    <ImportProperty("@SalesQuote", ImportPropertyAttribute.PropertyParentType.Secondary)> _
    Public Property SalesQuote() As Boolean
        Get
            Return GetProperty(_SalesQuoteProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_SalesQuoteProperty, value)
        End Set
    End Property

    <ImportProperty("@SalesOrder", ImportPropertyAttribute.PropertyParentType.Secondary)> _
    Public Property SalesOrder() As Boolean
        Get
            Return GetProperty(_SalesOrderProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_SalesOrderProperty, value)
        End Set
    End Property

    <ImportProperty("@SalesDelivery", ImportPropertyAttribute.PropertyParentType.Secondary)> _
    Public Property SalesDelivery() As Boolean
        Get
            Return GetProperty(_SalesDeliveryProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_SalesDeliveryProperty, value)
        End Set
    End Property

    <ImportProperty("@SalesInvoice", ImportPropertyAttribute.PropertyParentType.Secondary)> _
    Public Property SalesInvoice() As Boolean
        Get
            Return GetProperty(_SalesInvoiceProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_SalesInvoiceProperty, value)
        End Set
    End Property

    <ImportProperty("@SalesReturn", ImportPropertyAttribute.PropertyParentType.Secondary)> _
    Public Property SalesReturn() As Boolean
        Get
            Return GetProperty(_SalesReturnProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_SalesReturnProperty, value)
        End Set
    End Property

    <ImportProperty("@SalesCredit", ImportPropertyAttribute.PropertyParentType.Secondary)> _
    Public Property SalesCredit() As Boolean
        Get
            Return GetProperty(_SalesCreditProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_SalesCreditProperty, value)
        End Set
    End Property

    <ImportProperty("@Payment", ImportPropertyAttribute.PropertyParentType.Secondary)> _
    Public Property Payment() As Boolean
        Get
            Return GetProperty(_PaymentProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_PaymentProperty, value)
        End Set
    End Property

    <ImportProperty("@Receipt", ImportPropertyAttribute.PropertyParentType.Secondary)> _
    Public Property Receipt() As Boolean
        Get
            Return GetProperty(_ReceiptProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ReceiptProperty, value)
        End Set
    End Property

    <ImportProperty("@JobCostedInvoice", ImportPropertyAttribute.PropertyParentType.Secondary)> _
    Public Property JobCostedInvoice() As Boolean
        Get
            Return GetProperty(_JobCostedInvoiceProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_JobCostedInvoiceProperty, value)
        End Set
    End Property

    <ImportProperty("@JobCredit", ImportPropertyAttribute.PropertyParentType.Secondary)> _
    Public Property JobCredit() As Boolean
        Get
            Return GetProperty(_JobCreditProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_JobCreditProperty, value)
        End Set
    End Property

    <ImportProperty("@JobEstimate", ImportPropertyAttribute.PropertyParentType.Secondary)> _
    Public Property JobEstimate() As Boolean
        Get
            Return GetProperty(_JobEstimateProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_JobEstimateProperty, value)
        End Set
    End Property

    <ImportProperty("@JobPreInvoice", ImportPropertyAttribute.PropertyParentType.Secondary)> _
    Public Property JobPreInvoice() As Boolean
        Get
            Return GetProperty(_JobPreInvoiceProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_JobPreInvoiceProperty, value)
        End Set
    End Property

    <ImportProperty("@ServiceQuote", ImportPropertyAttribute.PropertyParentType.Secondary)> _
    Public Property ServiceQuote() As Boolean
        Get
            Return GetProperty(_ServiceQuoteProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ServiceQuoteProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The framework's write check consults this override before SetProperty stores a value, so a
    ''' False result here refuses the assignment.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      ' IsNew is tested first, so for new objects the property name is never examined and Customer
      ' stays writable; once the object is not new, only Customer is locked here.
      If Not Me.IsNew AndAlso propertyName.Equals(_CustomerProperty.Name) Then
        Return False
      End If

      ' Every other property, and Customer on new objects, falls back to the base class decision.
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
      ' Base rules are added first so the import base class keeps its own checks alongside the one
      ' added below.
      MyBase.AddBusinessRules()

      ' The rule is attached to the property name "Code" as text, with priority 5, so it is
      ' ordered after lower-numbered rules registered for Code.
      ValidationRules.AddRule(Of CustomerContactImport)(AddressOf RecordIsNotFound, "Code", 5)
    End Sub

    ''' <summary>
    ''' Shared rule method in the CSLA RuleHandler shape: it returns True when the rule passes and
    ''' fills e with the message and severity when it fails.
    ''' </summary>
    Protected Shared Function RecordIsNotFound(ByVal target As CustomerContactImport, _
                                           ByVal e As RuleArgs) As Boolean
      ' The comparison is an exact string match. A new contact fetched with unknown code "17"
      ' fails with "Contact 17 does not exist...", and a blank new contact with code "0" passes. A
      ' loaded contact passes whatever its code, because IsNew is False.
      If target.Code.Equals("0") = False AndAlso target.IsNew Then
        e.Description = String.Format("Contact {0} does not exist. New contacts must have a code of '0'", target.Code)
        ' Error severity, rather than Warning or Information, is the level that makes the object
        ' invalid.
        e.Severity = RuleSeverity.Error

        Return False
      End If

      ' Reaching here means the object is not new or its code is exactly "0".
      Return True
    End Function


#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Each branch of the fetch fills the object, so for a code with no row the caller still gets
    ''' an object: a blank new contact for "0", or one carrying the RecordIsNotFound error; callers
    ''' need to check its broken rules rather than test for Nothing.
    ''' </summary>
    Public Shared Function GetCustomerContact(ByVal Code As String) As CustomerContactImport
      Return DataPortal.Fetch(Of CustomerContactImport)(New SingleCriteria(Of CustomerContactImport, String)(Code))
    End Function

#End Region

#Region " Data Access Methods "

    ''' <summary>
    ''' The data portal finds this method by its criteria type, so the SingleCriteria(Of
    ''' CustomerContactImport, String) built in GetCustomerContact must keep the same generic
    ''' arguments.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomerContactImport, String))
      ' The nested Using blocks dispose the reader, the command and the connection manager in
      ' reverse order, even when a read throws.
      Using conManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = conManager.Connection.CreateCommand()
          cmd.CommandType = CommandType.Text
          ' Only fixed literals are formatted into the SQL text; the requested code travels
          ' separately as the @Code parameter.
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Code", "[dr].[CustomerContactExport]", "Code")
          cmd.Parameters.AddWithValue("@Code", criteria.Value)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

            ' Only the first matching row is read; any further rows with the same Code are
            ' ignored.
            Dim blnResult As Boolean = dr.Read()

            ' A missing row is not treated as an exception; both not-found paths return a usable
            ' object.
            If blnResult = False Then
              ' "0" is the default CustomerId so it can be a new record
              If criteria.Value = "0" Then
                ' The text must equal "0" exactly, so a code such as "00" takes the other branch.
                ' The create sets Id to 0, which makes Code read "0" and lets RecordIsNotFound
                ' pass.
                Me.DataPortal_Create()

                ' Rules are run here because the values above were set through LoadProperty, which
                ' does not run them itself; a blank contact can still break the other property
                ' rules.
                Me.CheckRules()
              Else
                ' An unknown non-zero code is kept as the Id, or in FetchCode when it is not a
                ' number, so Code still reports the requested value. MarkNew then makes
                ' RecordIsNotFound fail, because the code is not "0" and the object is new. The row
                ' is returned carrying an error instead of throwing.
                KeepRequestedCode(_IdProperty, criteria.Value)

                Me.MarkNew()

                ' Checking after MarkNew evaluates RecordIsNotFound against the kept code with
                ' IsNew set.
                Me.CheckRules()
              End If

            Else
              ' Unlike the two not-found branches, the found branch loads values without calling
              ' CheckRules.
              With dr
                ' The view's Code column is read as an integer into Id, so Code later reads back
                ' the same number as text.
                LoadProperty(Of Integer)(_IdProperty, .GetInteger("Code"))
                ' LoadProperty writes each value directly, without the CanWriteProperty check, so
                ' Customer is filled here even though it is locked for existing contacts.
                LoadProperty(Of Integer)(_CustomerProperty, .GetInteger("CustomerId"))
                LoadProperty(Of String)(_SalutationProperty, .GetString("Salutation"))
                LoadProperty(Of String)(_FirstNameProperty, .GetString("FirstName"))
                LoadProperty(Of String)(_LastNameProperty, .GetString("LastName"))
                LoadProperty(Of String)(_EmailProperty, .GetString("Email"))
                LoadProperty(Of String)(_TelephoneProperty, .GetString("Telephone"))
                LoadProperty(Of String)(_MobileProperty, .GetString("Mobile"))
                LoadProperty(Of String)(_FaxProperty, .GetString("Fax"))
                LoadProperty(Of String)(_PositionProperty, .GetString("Position"))
                LoadProperty(Of Boolean)(_IsPrimaryProperty, .GetBoolean("IsPrimary"))
                LoadProperty(Of Boolean)(_SendStatementProperty, .GetBoolean("SendStatement"))
                ' Columns are matched by name, so the load order of these flags does not need to
                ' follow their declaration order.
                LoadProperty(Of Boolean)(_SalesQuoteProperty, .GetBoolean("SalesQuote"))
                LoadProperty(Of Boolean)(_SalesCreditProperty, .GetBoolean("SalesCredit"))
                LoadProperty(Of Boolean)(_SalesDeliveryProperty, .GetBoolean("SalesDelivery"))
                LoadProperty(Of Boolean)(_SalesInvoiceProperty, .GetBoolean("SalesInvoice"))
                LoadProperty(Of Boolean)(_SalesOrderProperty, .GetBoolean("SalesOrder"))
                LoadProperty(Of Boolean)(_SalesReturnProperty, .GetBoolean("SalesReturn"))
                LoadProperty(Of Boolean)(_PaymentProperty, .GetBoolean("Payment"))
                LoadProperty(Of Boolean)(_ReceiptProperty, .GetBoolean("Receipt"))
                LoadProperty(Of Boolean)(_JobCostedInvoiceProperty, .GetBoolean("JobCostedInvoice"))
                LoadProperty(Of Boolean)(_JobCreditProperty, .GetBoolean("JobCredit"))
                LoadProperty(Of Boolean)(_JobEstimateProperty, .GetBoolean("JobEstimate"))
                LoadProperty(Of Boolean)(_JobPreInvoiceProperty, .GetBoolean("JobPreInvoice"))
                LoadProperty(Of Boolean)(_ServiceQuoteProperty, .GetBoolean("ServiceQuote"))
              End With
            End If

          End Using

        End Using
      End Using
    End Sub

    Private Overloads Sub DataPortal_Create()
      ' Id is set to 0 first so that Code reads "0" as soon as the object is created.
      LoadProperty(Of Integer)(_IdProperty, 0)

      MyBase.DataPortal_Create()

      ' MarkNew comes after the base call, so the object is flagged new when this method returns;
      ' RecordIsNotFound and CanWriteProperty both read that flag.
      Me.MarkNew()
    End Sub

#End Region

  End Class

End Namespace
