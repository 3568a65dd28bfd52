' Reads every row of the [dr].[CustomerContactExport] view into a read-only list of customer
' contact records for export. CustomerContactExportInfoList.DataPortal_Fetch opens a Platform
' connection, runs a SELECT * and, for each row, calls the Friend factory GetObject. GetObject
' goes through DataPortal.FetchChild to the private Child_Fetch, which copies named columns into
' the registered properties. The list is unlocked and its change notifications are switched off
' for the load, then both are restored. Each record exposes only getters, so its values are set
' solely during the fetch.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Export

  ''' <summary>
  ''' One row of the contact export view; every property is loaded once by Child_Fetch and can only
  ''' be read afterwards.
  ''' </summary>
  <TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of CustomerContactExportInfo)))>
  Public Class CustomerContactExportInfo
    Inherits CalvefenReadOnlyBase(Of CustomerContactExportInfo)

#Region " Properties "

    ''' <summary>
    ''' Overrides the base Id, but the value is loaded from the view's "Code" column, not from a
    ''' column named Id.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return ReadProperty(_IdProperty)
      End Get
    End Property
    ''' <summary>
    ''' The lambda lets RegisterProperty take the name "Id" from the property itself, so renaming
    ''' the property keeps the registration in step; being Shared, it is registered once per type.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    ''' <summary>
    ''' Has no backing field of its own; it formats the Id on every read, so an Id of 42 yields
    ''' "42".
    ''' </summary>
    Public ReadOnly Property Code() As String
      Get
        Return String.Format("{0}", ReadProperty(_IdProperty))
      End Get
    End Property


    Public ReadOnly Property Customer() As String
      Get
        Return ReadProperty(_CustomerProperty)
      End Get
    End Property
    Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customer)

    Public ReadOnly Property Salutation() As String
      Get
        Return ReadProperty(_SalutationProperty)
      End Get
    End Property
    Private Shared ReadOnly _SalutationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Salutation)

    Public ReadOnly Property FirstName() As String
      Get
        Return ReadProperty(_FirstNameProperty)
      End Get
    End Property
    Private Shared ReadOnly _FirstNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FirstName)

    Public ReadOnly Property LastName() As String
      Get
        Return ReadProperty(_LastNameProperty)
      End Get
    End Property
    Private Shared ReadOnly _LastNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastName)

    ''' <summary>
    ''' With no access modifier this and the following properties are Public by default in a Visual
    ''' Basic class, like the ones declared Public above.
    ''' </summary>
    ReadOnly Property IsPrimary() As Boolean
      Get
        Return ReadProperty(_isPrimary)
      End Get
    End Property
    ''' <summary>
    ''' The field name does not need to match the property, because the registered name comes from
    ''' the lambda (IsPrimary), not from the field.
    ''' </summary>
    Private Shared ReadOnly _isPrimary As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsPrimary)

    ReadOnly Property Email() As String
      Get
        Return ReadProperty(_EmailProperty)
      End Get
    End Property
    Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)

    ReadOnly Property Telephone() As String
      Get
        Return ReadProperty(_TelephoneProperty)
      End Get
    End Property
    Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone)

    ReadOnly Property Fax() As String
      Get
        Return ReadProperty(_FaxProperty)
      End Get
    End Property
    Private Shared ReadOnly _FaxProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Fax)

    ReadOnly Property Mobile() As String
      Get
        Return ReadProperty(_MobileProperty)
      End Get
    End Property
    Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mobile)

    ReadOnly Property Position() As String
      Get
        Return ReadProperty(_PositionProperty)
      End Get
    End Property
    Private Shared ReadOnly _PositionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Position)

    ''' <summary>
    ''' From here on, each Boolean flag is filled from the view column with exactly the same name as
    ''' its property.
    ''' </summary>
    ReadOnly Property SendStatement() As Boolean
      Get
        Return ReadProperty(_SendStatement)
      End Get
    End Property
    Private Shared ReadOnly _SendStatement As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SendStatement)

    ReadOnly Property SalesQuote() As Boolean
      Get
        Return ReadProperty(_salesQuote)
      End Get
    End Property
    Private Shared ReadOnly _salesQuote As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SalesQuote)

    ReadOnly Property SalesOrder() As Boolean
      Get
        Return ReadProperty(_salesOrder)
      End Get
    End Property
    Private Shared ReadOnly _salesOrder As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SalesOrder)

    ReadOnly Property SalesDelivery() As Boolean
      Get
        Return ReadProperty(_salesDelivery)
      End Get
    End Property
    Private Shared ReadOnly _salesDelivery As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SalesDelivery)

    ReadOnly Property SalesInvoice() As Boolean
      Get
        Return ReadProperty(_salesInvoice)
      End Get
    End Property
    Private Shared ReadOnly _salesInvoice As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SalesInvoice)

    ReadOnly Property SalesReturn() As Boolean
      Get
        Return ReadProperty(_salesReturn)
      End Get
    End Property
    Private Shared ReadOnly _salesReturn As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SalesReturn)

    ReadOnly Property SalesCredit() As Boolean
      Get
        Return ReadProperty(_salesCredit)
      End Get
    End Property
    Private Shared ReadOnly _salesCredit As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SalesCredit)

    ReadOnly Property Payment() As Boolean
      Get
        Return ReadProperty(_payment)
      End Get
    End Property
    Private Shared ReadOnly _payment As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Payment)

    ReadOnly Property Receipt() As Boolean
      Get
        Return ReadProperty(_receipt)
      End Get
    End Property
    Private Shared ReadOnly _receipt As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Receipt)

    ReadOnly Property JobCostedInvoice() As Boolean
      Get
        Return ReadProperty(_JobCostedInvoice)
      End Get
    End Property
    Private Shared ReadOnly _JobCostedInvoice As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobCostedInvoice)

    ReadOnly Property JobCredit() As Boolean
      Get
        Return ReadProperty(_JobCredit)
      End Get
    End Property
    Private Shared ReadOnly _JobCredit As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobCredit)

    ReadOnly Property JobEstimate() As Boolean
      Get
        Return ReadProperty(_JobEstimate)
      End Get
    End Property
    Private Shared ReadOnly _JobEstimate As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobEstimate)

    ReadOnly Property JobPreInvoice() As Boolean
      Get
        Return ReadProperty(_JobPreInvoice)
      End Get
    End Property
    Private Shared ReadOnly _JobPreInvoice As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobPreInvoice)

    ReadOnly Property ServiceQuote() As Boolean
      Get
        Return ReadProperty(_ServiceQuote)
      End Get
    End Property
    Private Shared ReadOnly _ServiceQuote As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceQuote)

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Friend so that only code in this assembly, such as the list below, creates records; the
    ''' reader must already be positioned on a row, because FetchChild hands it unchanged to
    ''' Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CustomerContactExportInfo

      Return DataPortal.FetchChild(Of CustomerContactExportInfo)(edr)

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Called by the data portal rather than directly, which is why it can stay Private.
    ''' LoadProperty sets each value without the authorization checks or change notifications that a
    ''' normal setter would raise. Columns are read by name, so their order in the view does not
    ''' matter, but each name here must exist in the view.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        ' The view's Code column becomes the Id, which Code then formats back to text.
        LoadProperty(_IdProperty, .GetInteger("Code"))
        LoadProperty(_CustomerProperty, .GetString("Customer"))
        LoadProperty(_FirstNameProperty, .GetString("FirstName"))
        LoadProperty(_LastNameProperty, .GetString("LastName"))
        LoadProperty(_isPrimary, .GetBoolean("IsPrimary"))
        LoadProperty(_SalutationProperty, .GetString("Salutation"))
        LoadProperty(_EmailProperty, .GetString("Email"))
        LoadProperty(_TelephoneProperty, .GetString("Telephone"))
        LoadProperty(_FaxProperty, .GetString("Fax"))
        LoadProperty(_MobileProperty, .GetString("Mobile"))
        LoadProperty(_PositionProperty, .GetString("Position"))
        LoadProperty(_SendStatement, .GetBoolean("SendStatement"))
        LoadProperty(_salesQuote, .GetBoolean("SalesQuote"))
        LoadProperty(_salesOrder, .GetBoolean("SalesOrder"))
        LoadProperty(_salesDelivery, .GetBoolean("SalesDelivery"))
        LoadProperty(_salesInvoice, .GetBoolean("SalesInvoice"))
        LoadProperty(_salesReturn, .GetBoolean("SalesReturn"))
        LoadProperty(_salesCredit, .GetBoolean("SalesCredit"))
        LoadProperty(_payment, .GetBoolean("Payment"))
        LoadProperty(_receipt, .GetBoolean("Receipt"))
        LoadProperty(_JobCostedInvoice, .GetBoolean("JobCostedInvoice"))
        LoadProperty(_JobCredit, .GetBoolean("JobCredit"))
        LoadProperty(_JobEstimate, .GetBoolean("JobEstimate"))
        LoadProperty(_JobPreInvoice, .GetBoolean("JobPreInvoice"))
        LoadProperty(_ServiceQuote, .GetBoolean("ServiceQuote"))
      End With

    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Read-only collection of the contact records; it is filled only by DataPortal_Fetch, from the
  ''' whole view at once.
  ''' </summary>
  Public Class CustomerContactExportInfoList
    Inherits CalvefenReadOnlyListBase(Of CustomerContactExportInfoList, CustomerContactExportInfo)


    ''' <summary>
    ''' Private so that instances come only through the data portal, which can call a non-public
    ''' constructor.
    ''' </summary>
    Private Sub New()
      MyBase.New()
    End Sub


    ''' <summary>
    ''' Takes no criteria, so every fetch loads the entire view with no filtering.
    ''' </summary>
    Private Sub DataPortal_Fetch()
      ' The list has to be writable for Add to succeed, and turning off list-changed events avoids
      ' one notification per added row.
      IsReadOnly = False
      RaiseListChangedEvents = False

      ' Nested Using blocks dispose the reader, then the command, then the connection manager, in
      ' that order.
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' Uses the report command timeout instead of the provider default, since the whole view
          ' is read in one query.
          cmd.CommandTimeout = Database.DefaultReportCommandTimeOut
          ' The view name is a constant placed into the text by String.Format, so no user input
          ' reaches the SQL.
          cmd.CommandText = String.Format("SELECT * from {0}", "[dr].[CustomerContactExport]")

          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            ' When the view returns no rows, the loop never runs and the list stays empty.
            While edr.Read()
              Add(CustomerContactExportInfo.GetObject(edr))
            End While
          End Using
        End Using
      End Using

      ' Both settings are restored only after every row has been added, so callers receive a
      ' locked list with notifications switched back on.
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

  End Class

End Namespace
