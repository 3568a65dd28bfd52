' Holds a read-only summary of one periodic bill, built from a single data-reader row. GetObject
' hands the reader to the CSLA data portal, which calls Child_Fetch on a new instance. Child_Fetch
' copies columns into the registered properties. It also joins the optional invoice and delivery
' customers into display text and works out Active from the expiry method. The constructor is
' private, so instances come only through GetObject, from code in the same assembly that walks the
' reader row by row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Commands.CommonCommands

Namespace Debtors

  <Serializable()>
  Public NotInheritable Class PeriodicBillInfo

    Inherits CalvefenReadOnlyBase(Of PeriodicBillInfo)

#Region " Properties "

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property
    ''' <summary>
    ''' Each value lives in the CSLA field manager under its registered PropertyInfo. Getters only
    ''' read it and Child_Fetch alone loads it, so the object does not change after the fetch.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public ReadOnly Property TransactionNumber As String
      Get
        Return GetProperty(_TransactionNumberProperty)
      End Get
    End Property
    Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)

    Public ReadOnly Property CustomerCode As String
      Get
        Return GetProperty(_CustomerCodeProperty)
      End Get
    End Property
    Private Shared ReadOnly _CustomerCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerCode)

    Public ReadOnly Property CustomerName As String
      Get
        Return GetProperty(_CustomerNameProperty)
      End Get
    End Property
    Private Shared ReadOnly _CustomerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerName)

    Public ReadOnly Property StartDate As Date
      Get
        Return GetProperty(_StartDateProperty)
      End Get
    End Property
    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)

    Public ReadOnly Property NextDueOn As Date
      Get
        Return GetProperty(_NextDueOnProperty)
      End Get
    End Property
    Private Shared ReadOnly _NextDueOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.NextDueOn)

    ''' <summary>
    ''' Active is worked out in Child_Fetch from the expiry method and is not read from a column.
    ''' For an expiry method not matched there it is never loaded, so it keeps the Boolean default
    ''' of False.
    ''' </summary>
    Public ReadOnly Property Active As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
    End Property
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    Public ReadOnly Property Schedule As String
      Get
        Return GetProperty(_ScheduleProperty)
      End Get
    End Property
    Private Shared ReadOnly _ScheduleProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Schedule)

    Public ReadOnly Property Total As Decimal
      Get
        Return GetProperty(_TotalProperty)
      End Get
    End Property
    Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)

    ''' <summary>
    ''' Empty when the row has no invoice customer; otherwise holds the code and name joined by
    ''' FormatCodeAndDescription.
    ''' </summary>
    Public ReadOnly Property InvoiceCustomer As String
      Get
        Return GetProperty(_InvoiceCustomerProperty)
      End Get
    End Property
    Private Shared ReadOnly _InvoiceCustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.InvoiceCustomer)

    Public ReadOnly Property DeliveryCustomer As String
      Get
        Return GetProperty(_DeliveryCustomerProperty)
      End Get
    End Property
    Private Shared ReadOnly _DeliveryCustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DeliveryCustomer)

    Public ReadOnly Property Reference As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
    End Property
    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

#End Region 'Properties                                                                                                                      

#Region " Constructors "

    ''' <summary>
    ''' Private, so callers cannot create an instance with New and must go through the data portal.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The reader must already sit on a row, meaning Read has returned True. Fetching does not
    ''' advance it, so the caller controls iteration.
    ''' </summary>
    Friend Shared Function GetObject(edr As Core.Data.ExtendedSafeDataReader) As PeriodicBillInfo
      Return DataPortal.FetchChild(Of PeriodicBillInfo)(edr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads only the current row. Column names must match the result set of the procedure the
    ''' caller ran.
    ''' </summary>
    Private Overloads Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)

      With edr

        LoadProperty(_IdProperty, .GetInteger("PeriodicBillId"))
        LoadProperty(_CustomerCodeProperty, .GetString("OrderCustomerCode"))
        LoadProperty(_CustomerNameProperty, .GetString("OrderCustomerName"))

        ' An id of zero or less means no separate invoice customer. The text is then left empty
        ' instead of being built from that row's code and name columns.
        LoadProperty(_InvoiceCustomerProperty, If(.GetInteger("InvoiceCustomerId") <= 0, _
                                                  String.Empty, _
                                                  FormatCodeAndDescription(.GetString("InvoiceCustomerCode"), .GetString("InvoiceCustomerName"))))


        LoadProperty(_DeliveryCustomerProperty, If(.GetInteger("DeliveryCustomerId") <= 0, _
                                                   String.Empty, _
                                                   FormatCodeAndDescription(.GetString("DeliveryCustomerCode"), .GetString("DeliveryCustomerName"))))


        LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
        LoadProperty(_NextDueOnProperty, .GetDateTime("NextDueOn"))
        LoadProperty(_TotalProperty, .GetDecimal("Total"))
        ' TransactionNumber is filled from the PeriodicBillNumber column.
        LoadProperty(_TransactionNumberProperty, .GetString("PeriodicBillNumber"))
        LoadProperty(_ReferenceProperty, .GetString("Reference"))
        LoadProperty(_ScheduleProperty, .GetString("Schedule"))

        ' The expiry method decides which column, if any, controls Active. Under Occurrences, a
        ' row with RemainingOccurrences 0 is inactive, while 3 (or any other nonzero value) is
        ' active.
        Select Case .GetEnum(Of Enumerations.ExpiryMethod)("ExpiryMethodId")
          Case Enumerations.ExpiryMethod.Never
            LoadProperty(_ActiveProperty, True)

          Case Enumerations.ExpiryMethod.ExpiryDate
            ' Compares against the system date from the user default manager, not the machine
            ' clock. The test is strictly less-than, so when the system date equals the expiry
            ' date the bill already counts as inactive.
            LoadProperty(_ActiveProperty, UserDefaultManager.GetManager.CM.SystemDate < .GetDateTime("ExpiryDate"))

          Case Enumerations.ExpiryMethod.Occurrences
            LoadProperty(_ActiveProperty, .GetInteger("RemainingOccurrences") <> 0)

        End Select

      End With

    End Sub

#End Region

  End Class

End Namespace
