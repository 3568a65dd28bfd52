' Represents one supplier contact for the import process as a CSLA business object.
' GetSupplierContact sends a code through the data portal to DataPortal_Fetch. That method either
' loads every registered property from the matching [cr].[SupplierContactExport] row, or leaves a
' new object and runs its rules at once. The rule RecordIsNotFound then separates a request to
' create a contact, which uses code "0", from a reference to a contact that does not exist. Once
' an object is no longer new, CanWriteProperty blocks writes to Supplier.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports System.Reflection
Imports System.Text

Namespace Import

  ''' <summary>
  ''' Each property is registered with RegisterProperty, so GetProperty, SetProperty and
  ''' LoadProperty all read and write one backing store keyed by the shared PropertyInfo fields.
  ''' </summary>
  <Serializable()>
  <System.ComponentModel.TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of SupplierContactImport)))>
  Public Class SupplierContactImport

    Inherits ImportBusinessBase(Of SupplierContactImport)

#Region " Business Methods "

    ''' <summary>
    ''' Id has no setter, so only LoadProperty fills it: from the Code column of a found row in
    ''' DataPortal_Fetch, or with 0 in DataPortal_Create.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    <IgnoreForUpdate>
    <RequiredForNew()>
    <RequiredForUpdate()>
    <StringLength(25)>
    <ImportProperty("@Code", "")>
    Public ReadOnly Property Code As String
      Get
        ' Code is the Id as text: Id 0 gives "0" and Id 123 gives "123". It has no setter, so Id
        ' is the only way to change it. A fetched code that is not a number is kept as it is.
        If FetchCode IsNot Nothing Then Return FetchCode
        Return String.Format("{0}", Id)
      End Get
    End Property

    ''' <summary>
    ''' Supplier has a public setter, but CanWriteProperty refuses this property's name once the
    ''' object is not new, so a supplier can be chosen only for a new contact.
    ''' </summary>
    Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Supplier)
    <RequiredForNew()>
    <IgnoreForUpdate>
    <ImportProperty("@SupplierId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSupplierLookUpEdit")>
    Public Property Supplier As Integer
      Get
        Return GetProperty(_SupplierProperty)
      End Get
      Set(value As Integer)
        SetProperty(_SupplierProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _SalutationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Salutation)
    <ImportProperty("@Salutation")>
    <StringLength(5)>
    Public Property Salutation() As String
      Get
        Return GetProperty(_SalutationProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_SalutationProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _FirstNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FirstName)
    <ImportProperty("@FirstName")>
    <RequiredForNew()>
    <StringLength(55)>
    Public Property FirstName() As String
      Get
        Return GetProperty(_FirstNameProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_FirstNameProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _LastNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastName)
    <ImportProperty("@LastName")>
    <RequiredForNew()>
    <StringLength(25)>
    Public Property LastName() As String
      Get
        Return GetProperty(_LastNameProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_LastNameProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)
    <ImportProperty("@Email")>
    <StringLength(100)>
    <RegularExpression(RegExPatterns.Email)>
    Public Property Email() As String
      Get
        Return GetProperty(_EmailProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_EmailProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone)
    <ImportProperty("@Telephone")>
    <StringLength(25)>
    Public Property Telephone() As String
      Get
        Return GetProperty(_TelephoneProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_TelephoneProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _FaxProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Fax)
    <ImportProperty("@Fax")>
    <StringLength(25)>
    Public Property Fax() As String
      Get
        Return GetProperty(_FaxProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_FaxProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mobile)
    <ImportProperty("@Mobile")>
    <StringLength(25)>
    Public Property Mobile() As String
      Get
        Return GetProperty(_MobileProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_MobileProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _PositionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Position)
    <ImportProperty("@Position")>
    <StringLength(25)>
    Public Property Position() As String
      Get
        Return GetProperty(_PositionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_PositionProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _IsPrimaryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsPrimary)
    <ImportProperty("@IsPrimary")>
    <RequiredForNew()>
    Public Property IsPrimary() As Boolean
      Get
        Return GetProperty(_IsPrimaryProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_IsPrimaryProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _SendStatementProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SendStatement)
    <ImportProperty("@SendStatement")>
    <RequiredForNew()>
    Public Property SendStatement() As Boolean
      Get
        Return GetProperty(_SendStatementProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_SendStatementProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Unlike the contact fields above, the eight flags from PurchaseOrder through Receipt are
    ''' tagged PropertyParentType.Secondary and carry no required or length attribute.
    ''' </summary>
    Private Shared ReadOnly _PurchaseOrderProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PurchaseOrder)
    <ImportProperty("@PurchaseOrder", ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property PurchaseOrder() As Boolean
      Get
        Return GetProperty(_PurchaseOrderProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_PurchaseOrderProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _PurchaseRequisitionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PurchaseRequisition)
    <ImportProperty("@PurchaseRequisition", ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property PurchaseRequisition() As Boolean
      Get
        Return GetProperty(_PurchaseRequisitionProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_PurchaseRequisitionProperty, value)
      End Set
    End Property


    Private Shared ReadOnly _PurchaseDeliveryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PurchaseDelivery)
    <ImportProperty("@PurchaseDelivery", ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property PurchaseDelivery() As Boolean
      Get
        Return GetProperty(_PurchaseDeliveryProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_PurchaseDeliveryProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _PurchaseInvoiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PurchaseInvoice)
    <ImportProperty("@PurchaseInvoice", ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property PurchaseInvoice() As Boolean
      Get
        Return GetProperty(_PurchaseInvoiceProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_PurchaseInvoiceProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _PurchaseReturnProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PurchaseReturn)
    <ImportProperty("@PurchaseReturn", ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property PurchaseReturn() As Boolean
      Get
        Return GetProperty(_PurchaseReturnProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_PurchaseReturnProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _PurchaseCreditProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PurchaseCredit)
    <ImportProperty("@PurchaseCredit", ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property PurchaseCredit() As Boolean
      Get
        Return GetProperty(_PurchaseCreditProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_PurchaseCreditProperty, value)
      End Set
    End Property


    Private Shared ReadOnly _PaymentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Payment)
    <ImportProperty("@Payment", ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property Payment() As Boolean
      Get
        Return GetProperty(_PaymentProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_PaymentProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _ReceiptProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Receipt)
    <ImportProperty("@Receipt", ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property Receipt() As Boolean
      Get
        Return GetProperty(_ReceiptProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_ReceiptProperty, value)
      End Set
    End Property

#End Region

#Region " Overrides "

    ''' <summary>
    ''' Only the Supplier property is affected, and only when IsNew is False; every other case falls
    ''' through to the base class. For example, a fetched contact gets False for "Supplier" but the
    ''' base answer for "FirstName". String.Equals here is an ordinal, case-sensitive comparison, so
    ''' "supplier" in lower case is not matched.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If Not IsNew AndAlso propertyName.Equals(_SupplierProperty.Name) Then
        Return False
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Base rules are added first, then RecordIsNotFound is attached to "Code", so a break from it
    ''' is reported against the Code property.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(AddressOf RecordIsNotFound, "Code")
    End Sub

    ''' <summary>
    ''' Fails only when both conditions hold: the object is new and Code is not exactly "0". For a
    ''' new object whose Code is "57", it sets the message "Contact 57 does not exist. New contacts
    ''' must have a code of '0'" with Error severity and returns False. A new object with Code "0",
    ''' or any object that is not new, passes.
    ''' </summary>
    Protected Shared Function RecordIsNotFound(target As SupplierContactImport, e As Csla.Validation.RuleArgs) As Boolean
      ' The comparison is plain string equality, so "00" or " 0" is not treated as the create code
      ' and fails the rule on a new object.
      If Not target.Code.Equals("0") AndAlso target.IsNew Then
        e.Description = String.Format("Contact {0} does not exist. New contacts must have a code of '0'", target.Code)
        e.Severity = Csla.Validation.RuleSeverity.Error
        Return False
      End If

      Return True
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Wraps the code in a SingleCriteria so the data portal routes the call to the
    ''' DataPortal_Fetch overload that takes that criteria type. The object returned may be new
    ''' rather than loaded, so callers need IsNew or the broken rules to tell the cases apart.
    ''' </summary>
    Public Shared Function GetSupplierContact(Code As String) As SupplierContactImport
      Return DataPortal.Fetch(Of SupplierContactImport)(New SingleCriteria(Of SupplierContactImport, String)(Code))
    End Function

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SupplierContactImport, String))

      ' The Using blocks dispose the reader, command and connection in reverse order, including on
      ' the Exit Sub paths and when an exception leaves early.
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Code",
                                          "[cr].[SupplierContactExport]",
                                          "Code")

          ' The code travels as a parameter rather than being spliced into the SQL text, so
          ' whatever the import supplies is only compared against the Code column.
          cmd.Parameters.AddWithValue("@Code", criteria.Value)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            ' Only the first row is read; if several rows share the code, the rest are ignored.
            Dim found As Boolean = dr.Read
            ' A missing row produces a new object on both branches. The requested code decides
            ' whether that is a valid create ("0") or a reference that must fail validation.
            If Not found AndAlso criteria.Value = "0" Then
              '  Check if we want to create a new contact
              '  If we do; create and exit
              DataPortal_Create()
              ' Rules are checked here so the returned object already carries its broken rules.
              ' For code "0", RecordIsNotFound passes because DataPortal_Create has just set Id to
              ' 0.
              CheckRules()
              Exit Sub
            ElseIf Not found Then
              ' The requested code is kept as Id, or in FetchCode when it is not a number, so that
              ' Code echoes it back and RecordIsNotFound reports this new object as an error instead
              ' of creating a contact under that code.
              KeepRequestedCode(_IdProperty, criteria.Value)
              ' MarkNew is what makes the rule fire: RecordIsNotFound only fails while IsNew is
              ' True, so without it a missing code would look like a valid fetched contact.
              MarkNew()
              CheckRules()
              Exit Sub
            End If

            With dr
              ' Id is filled from the row's Code column, and the Code property reads the value
              ' back through Id.
              LoadProperty(_IdProperty, .GetInteger("Code"))
              ' Supplier is set with LoadProperty, which does not go through CanWriteProperty. The
              ' fetch can therefore fill it even though the property is locked for existing
              ' contacts.
              LoadProperty(_SupplierProperty, .GetInteger("SupplierId"))
              LoadProperty(_SalutationProperty, .GetString("Salutation"))
              LoadProperty(_FirstNameProperty, .GetString("FirstName"))
              LoadProperty(_LastNameProperty, .GetString("LastName"))
              LoadProperty(_EmailProperty, .GetString("Email"))
              LoadProperty(_TelephoneProperty, .GetString("Telephone"))
              LoadProperty(_FaxProperty, .GetString("Fax"))
              LoadProperty(_MobileProperty, .GetString("Mobile"))
              LoadProperty(_PositionProperty, .GetString("Position"))
              LoadProperty(_IsPrimaryProperty, .GetBoolean("IsPrimary"))
              LoadProperty(_SendStatementProperty, .GetBoolean("SendStatement"))
              LoadProperty(_PurchaseRequisitionProperty, .GetBoolean("PurchaseRequisition"))
              LoadProperty(_PurchaseCreditProperty, .GetBoolean("PurchaseCredit"))
              LoadProperty(_PurchaseDeliveryProperty, .GetBoolean("PurchaseDelivery"))
              LoadProperty(_PurchaseInvoiceProperty, .GetBoolean("PurchaseInvoice"))
              LoadProperty(_PurchaseOrderProperty, .GetBoolean("PurchaseRequisition"))
              LoadProperty(_PurchaseReturnProperty, .GetBoolean("PurchaseReturn"))
              LoadProperty(_PaymentProperty, .GetBoolean("Payment"))
              LoadProperty(_ReceiptProperty, .GetBoolean("Receipt"))
            End With
          End Using
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Shadows hides the base DataPortal_Create for the call made in DataPortal_Fetch. Id is set to
    ''' 0 before the base create runs, so Code reads "0" and RecordIsNotFound passes. The final
    ''' MarkNew keeps the object flagged as new after the base call returns.
    ''' </summary>
    Private Shadows Sub DataPortal_Create()
      LoadProperty(_IdProperty, 0)
      MyBase.DataPortal_Create()
      MarkNew()
    End Sub

#End Region

  End Class

End Namespace
