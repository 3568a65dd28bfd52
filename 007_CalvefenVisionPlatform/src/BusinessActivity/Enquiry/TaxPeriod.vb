' Defines read-only enquiry objects for one tax period and the transactions behind its tax boxes,
' all loaded through the CSLA data portal. TaxPeriod fetches its scalar values from a single row
' of [ba].[TaxPeriod] by id and throws when no row matches. It loads its tax box list only when
' first asked for it, and keeps custom view datasets per viewer name. TaxPeriodTransactionInfoList
' is fetched as a child of a tax box: it runs a stored procedure with the box's tax period id and
' box id, and builds one TaxPeriodTransactionInfo from each row of the open reader. Each
' transaction info reverses the sign of its three amounts when its type is one of six listed
' transaction types.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace BusinessActivity.Enquiry
  ''' <summary>
  ''' Scalar values are held in registered CSLA properties and filled only by DataPortal_Fetch, so
  ''' an instance obtained through GetObject is fully populated except for TaxBoxes.
  ''' </summary>
  <Serializable()> Public Class TaxPeriod
    Inherits CalvefenReadOnlyBase(Of TaxPeriod)

    Implements Platform.Enquiry.ICustomViewData


#Region " Business Methods "

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Holds display text rather than a date: the CreatedBy column, a spaced hyphen, and CreatedOn
    ''' in the current culture's short date pattern, as composed in DataPortal_Fetch.
    ''' </summary>
    Public ReadOnly Property CreatedOn() As String
      Get
        Return GetProperty(_CreatedOnProperty)
      End Get
    End Property

    ''' <summary>
    ''' Same "user - short date" text as CreatedOn, built from the LastModifiedBy and LastModifiedOn
    ''' columns.
    ''' </summary>
    Public ReadOnly Property LastModifiedOn() As String
      Get
        Return GetProperty(_LastModifiedOnProperty)
      End Get
    End Property

    Public ReadOnly Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

    Public ReadOnly Property StartDate() As Date
      Get
        Return GetProperty(_StartDateProperty)
      End Get
    End Property

    Public ReadOnly Property EndDate() As Date
      Get
        Return GetProperty(_EndDateProperty)
      End Get
    End Property

    Public ReadOnly Property Tax() As System.Boolean
      Get
        Return GetProperty(_TaxProperty)
      End Get
    End Property

    Public ReadOnly Property Payroll() As System.Boolean
      Get
        Return GetProperty(_PayrollProperty)
      End Get
    End Property

    Public ReadOnly Property WithHolding() As System.Boolean
      Get
        Return GetProperty(_WithHoldingProperty)
      End Get
    End Property

    Public ReadOnly Property IsClosed() As System.Boolean
      Get
        Return GetProperty(_IsClosedProperty)
      End Get
    End Property

    ''' <summary>
    ''' The list is not read in DataPortal_Fetch; the first access fetches it with this period's Id
    ''' and IsClosed and stores it, and later accesses return that stored list, so it reflects the
    ''' state at first read.
    ''' </summary>
    Public ReadOnly Property TaxBoxes As TaxBoxList
      Get
        ' FieldExists, not a Nothing check, decides whether the list was already loaded, so a
        ' loaded list is never fetched twice.
        If Not FieldManager.FieldExists(_TaxBoxesProperty) Then
          LoadProperty(_TaxBoxesProperty, Enquiry.TaxBoxList.GetList(Id, IsClosed))
        End If

        Return GetProperty(_TaxBoxesProperty)
      End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private so instances come only from the data portal via GetObject.
    ''' </summary>
    Private Sub New()
      ' prevent direct creation
    End Sub

    ''' <summary>
    ''' Shadows hides the base class GetObject; the Id is wrapped in SingleCriteria so the data
    ''' portal dispatches to the DataPortal_Fetch overload taking that criteria type.
    ''' </summary>
    Public Shared Shadows Function GetObject(ByVal Id As Integer) As TaxPeriod
      Return DataPortal.Fetch(Of TaxPeriod)(New SingleCriteria(Of TaxPeriod, Integer)(Id))
    End Function

#End Region

#Region "Custom Views"

    ''' <summary>
    ''' Cache keyed only by viewer name and kept for the object's lifetime; two viewer infos with
    ''' the same Name share the first dataset loaded.
    ''' </summary>
    Private _customViewData As New Dictionary(Of String, DataSet)
    ''' <summary>
    ''' On the first call for a given info.Name the dataset is built by CustomView.GetCustomViewData
    ''' for this period's Id; later calls with that name return the cached dataset without querying
    ''' again.
    ''' </summary>
    Public Function GetCustomViewData(ByVal info As Admin.ExternalDataViewerInfo) As System.Data.DataSet Implements Platform.Enquiry.ICustomViewData.GetCustomViewData
      If Not _customViewData.ContainsKey(info.Name) Then
        _customViewData.Add(info.Name, Platform.Enquiry.CustomView.GetCustomViewData(info, Id))
      End If

      Return _customViewData(info.Name)
    End Function

#End Region


#Region " Data Access "

    ''' <summary>
    ''' Loads a TaxPeriod object from the database, based on given criteria.
    ''' </summary>
    ''' <param name="criteria">The Id value.</param>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TaxPeriod, Integer))
      ' The Platform connection is opened through the connection manager and released by the Using
      ' block when the fetch ends or throws.
      Using CTX = ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlClient.SqlCommand = CTX.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' Column, table and key names are literal arguments to String.Format, giving twelve
          ' selected columns; the id itself is never formatted in but passed as the @TaxPeriodId
          ' parameter.
          cmd.CommandText = _
                  String.Format("SELECT {0}," & vbCrLf & _
                                "       {1}," & vbCrLf & _
                                "       {2}," & vbCrLf & _
                                "       {3}," & vbCrLf & _
                                "       {4}," & vbCrLf & _
                                "       {5}," & vbCrLf & _
                                "       {6}," & vbCrLf & _
                                "       {7}," & vbCrLf & _
                                "       {8}," & vbCrLf & _
                                "       {9}," & vbCrLf & _
                                "       {10}," & vbCrLf & _
                                "       {11}" & vbCrLf & _
                                "  FROM {12} " & vbCrLf & _
                                " WHERE {13} = @TaxPeriodId", _
                                "TaxPeriodId", "Description", "StartDate", "EndDate", "Tax", "Payroll", _
                                "WithHolding", "IsClosed", "CreatedOn", "LastModifiedOn", "LastModifiedBy", _
                                "CreatedBy", "[ba].[TaxPeriod]", "TaxPeriodId")
          cmd.Parameters.AddWithValue("@TaxPeriodId", criteria.Value)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
            ' Only the first returned row is read; if the query returns nothing the object cannot
            ' be built and the fetch fails.
            If dr.Read Then
              LoadProperty(_IdProperty, dr.GetInteger("TaxPeriodId"))
              LoadProperty(_DescriptionProperty, dr.GetString("Description"))
              LoadProperty(_StartDateProperty, dr.GetDateTime("StartDate"))
              LoadProperty(_EndDateProperty, dr.GetDateTime("EndDate"))
              LoadProperty(_TaxProperty, dr.GetBoolean("Tax"))
              LoadProperty(_PayrollProperty, dr.GetBoolean("Payroll"))
              LoadProperty(_WithHoldingProperty, dr.GetBoolean("WithHolding"))
              LoadProperty(_IsClosedProperty, dr.GetBoolean("IsClosed"))
              ' The {1:d} format drops the time part, so two modifications on the same day produce
              ' identical text.
              LoadProperty(_CreatedOnProperty, String.Format("{0} - {1:d}", dr.GetString("CreatedBy"), dr.GetDateTime("CreatedOn")))
              LoadProperty(_LastModifiedOnProperty, String.Format("{0} - {1:d}", dr.GetString("LastModifiedBy"), dr.GetDateTime("LastModifiedOn")))
            Else
              ' A missing id surfaces as DoesNotExistException naming TaxPeriod rather than as an
              ' object with default values.
              Throw New DoesNotExistException(GetType(TaxPeriod))
            End If
          End Using

        End Using

      End Using

    End Sub

#End Region


#Region "Properties"

    ''' <summary>
    ''' Each field is registered once per type; GetProperty and LoadProperty in the members above
    ''' need these PropertyInfo objects.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.CreatedOn)
    Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.LastModifiedOn)
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Description)
    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) =
        RegisterProperty(Of Date)(Function(c) c.StartDate)
    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) =
        RegisterProperty(Of Date)(Function(c) c.EndDate)
    Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Boolean) =
        RegisterProperty(Of Boolean)(Function(c) c.Tax)
    Private Shared ReadOnly _PayrollProperty As PropertyInfo(Of Boolean) =
        RegisterProperty(Of Boolean)(Function(c) c.Payroll)
    Private Shared ReadOnly _WithHoldingProperty As PropertyInfo(Of Boolean) =
        RegisterProperty(Of Boolean)(Function(c) c.WithHolding)
    Private Shared ReadOnly _IsClosedProperty As PropertyInfo(Of Boolean) =
        RegisterProperty(Of Boolean)(Function(c) c.IsClosed)
    ''' <summary>
    ''' Never loaded during the fetch; it stays absent until TaxBoxes is first read.
    ''' </summary>
    Private Shared ReadOnly _TaxBoxesProperty As PropertyInfo(Of TaxBoxList) =
        RegisterProperty(Of TaxBoxList)(Function(c) c.TaxBoxes)


#End Region

  End Class

  ''' <summary>
  ''' Uses plain backing fields instead of registered properties; every field is set in Child_Fetch
  ''' from the current reader row.
  ''' </summary>
  <Serializable()> Public Class TaxPeriodTransactionInfo
    Inherits Core.CalvefenReadOnlyBase(Of TaxPeriodTransactionInfo)
    Implements Transaction.ITaxPeriodTransactionInfo

#Region " Business Methods "

    Private _Id As Integer
    Private _date As Date
    Private _reference As String
    Private _externalReference As String
    Private _Description As String
    Private _exclusiveAmount As Decimal
    Private _taxAmount As Decimal
    Private _inclusiveAmount As Decimal
    Private _transactionTypeId As Core.Enumerations.TransactionType
    Private _auditNo As String
    Private _taxBoxId As Integer
    Private _taxBoxCode As String
    Private _taxCode As String
    Private _taxDescription As String
    Private _transactionType As String
    Private _accountCode As String
    Private _accountName As String
    Private _accountType As String

    Public Overrides ReadOnly Property Id As Integer Implements Transaction.ITaxPeriodTransactionInfo.Id
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property [Date]() As Date Implements Transaction.ITaxPeriodTransactionInfo.Date
      Get
        Return _date
      End Get
    End Property

    Public ReadOnly Property Reference() As String Implements Transaction.ITaxPeriodTransactionInfo.Reference
      Get
        Return _reference
      End Get
    End Property

    Public ReadOnly Property ExternalReference As String Implements Transaction.ITaxPeriodTransactionInfo.ExternalReference
      Get
        Return _externalReference
      End Get
    End Property

    Public ReadOnly Property Description() As String Implements Transaction.ITaxPeriodTransactionInfo.Description
      Get
        Return _Description
      End Get
    End Property

    Public ReadOnly Property ExclusiveAmount() As Decimal Implements Transaction.ITaxPeriodTransactionInfo.ExclusiveAmount
      Get
        Return _exclusiveAmount
      End Get
    End Property

    Public ReadOnly Property TaxAmount() As Decimal Implements Transaction.ITaxPeriodTransactionInfo.TaxAmount
      Get
        Return _taxAmount
      End Get
    End Property

    Public ReadOnly Property InclusiveAmount() As Decimal Implements Transaction.ITaxPeriodTransactionInfo.InclusiveAmount
      Get
        Return _inclusiveAmount
      End Get
    End Property

    Public ReadOnly Property TransactionTypeId() As Core.Enumerations.TransactionType Implements Transaction.ITaxPeriodTransactionInfo.TransactionTypeId
      Get
        Return _transactionTypeId
      End Get
    End Property

    Public ReadOnly Property AuditNo() As String Implements Transaction.ITaxPeriodTransactionInfo.AuditNo
      Get
        Return _auditNo
      End Get
    End Property

    Public ReadOnly Property TaxBoxId() As Integer Implements Transaction.ITaxPeriodTransactionInfo.TaxBoxId
      Get
        Return _taxBoxId
      End Get
    End Property

    Public ReadOnly Property TaxBoxCode() As String Implements Transaction.ITaxPeriodTransactionInfo.TaxBoxCode
      Get
        Return _taxBoxCode
      End Get
    End Property

    Public ReadOnly Property TaxCode() As String Implements Transaction.ITaxPeriodTransactionInfo.TaxCode
      Get
        Return _taxCode
      End Get
    End Property

    Public ReadOnly Property TaxDescription() As String Implements Transaction.ITaxPeriodTransactionInfo.TaxDescription
      Get
        Return _taxDescription
      End Get
    End Property

    Public ReadOnly Property TransactionType() As String Implements Transaction.ITaxPeriodTransactionInfo.TransactionType
      Get
        Return _transactionType
      End Get
    End Property

    Public ReadOnly Property AccountCode As String Implements Transaction.ITaxPeriodTransactionInfo.AccountCode
      Get
        Return _accountCode
      End Get
    End Property
    Public ReadOnly Property AccountName As String Implements Transaction.ITaxPeriodTransactionInfo.AccountName
      Get
        Return _accountName
      End Get
    End Property
    Public ReadOnly Property AccountType As String Implements Transaction.ITaxPeriodTransactionInfo.AccountType
      Get
        Return _accountType
      End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()
      ' prevent direct creation
    End Sub

    ''' <summary>
    ''' The reader must already be positioned on a row (the caller has called Read); FetchChild
    ''' hands it to Child_Fetch, which reads that row without advancing.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As TaxPeriodTransactionInfo
      Return DataPortal.FetchChild(Of TaxPeriodTransactionInfo)(edr)
    End Function

    ''' <summary>
    ''' Column names must match what the stored procedure called from TaxPeriodTransactionInfoList
    ''' returns; a renamed column breaks this mapping.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        _Id = .GetInteger("TransactionId")
        _date = .GetDateTime("TransactionDate")
        _reference = .GetString("Reference")
        _externalReference = .GetString("ExternalReference")
        _Description = .GetString("Description")
        _transactionTypeId = .GetInt32("TransactionTypeId")
        _transactionType = .GetString("TransactionType")

        'turn amounts around if subtrac transaction type

        Dim multiplier As Integer = If(_transactionTypeId = Core.Enumerations.TransactionType.SalesInvoice OrElse _
                                     _transactionTypeId = Core.Enumerations.TransactionType.SalesCredit OrElse _
                                     _transactionTypeId = Core.Enumerations.TransactionType.Receipt OrElse _
                                     _transactionTypeId = Core.Enumerations.TransactionType.JobPreInvoice OrElse _
                                     _transactionTypeId = Core.Enumerations.TransactionType.JobCredit OrElse _
                                     _transactionTypeId = Core.Enumerations.TransactionType.JobCostedInvoice, -1, 1)

        ' The multiplier is -1 when the type is SalesInvoice, SalesCredit, Receipt, JobPreInvoice,
        ' JobCredit or JobCostedInvoice, and 1 otherwise. For a SalesInvoice with 100 exclusive,
        ' 15 tax and 115 inclusive, the stored amounts become -100, -15 and -115; any other type
        ' keeps 100, 15 and 115. All three amounts use the same multiplier, so any sum relation
        ' between them in the data still holds.
        _exclusiveAmount = .GetDecimal("ExclusiveAmount") * multiplier
        _taxAmount = .GetDecimal("TaxAmount") * multiplier
        _inclusiveAmount = .GetDecimal("InclusiveAmount") * multiplier
        _auditNo = .GetString("AuditNo")
        _taxBoxId = .GetInteger("TaxBoxId")
        _taxBoxCode = .GetString("TaxBoxCode")
        _taxCode = .GetString("TaxCode")
        _taxDescription = .GetString("TaxDescription")
        _accountCode = .GetString("AccountCode")
        _accountName = .GetString("AccountName")
        _accountType = .GetString("AccountType")
      End With
    End Sub

#End Region


  End Class

  ''' <summary>
  ''' A read-only collection of transaction rows for one tax box, filled only through GetList.
  ''' </summary>
  <Serializable()> Public Class TaxPeriodTransactionInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of TaxPeriodTransactionInfoList, TaxPeriodTransactionInfo)

#Region " Business Methods "


#End Region

#Region " Factory Methods "

    Private Sub New()
      ' prevent direct creation
    End Sub

    ''' <summary>
    ''' Friend and child-fetched, so it is built from within the assembly for a given tax box rather
    ''' than loaded as a root object.
    ''' </summary>
    Friend Shared Function GetList(ByVal parent As Transaction.ITaxBox) As TaxPeriodTransactionInfoList
      Return DataPortal.FetchChild(Of TaxPeriodTransactionInfoList)(parent)
    End Function

    Private Sub Child_Fetch(ByVal parent As Transaction.ITaxBox)
      ' Change events are suppressed and the list is made writable so rows can be added without
      ' raising a notification for each one; both settings are restored after loading.
      RaiseListChangedEvents = False
      IsReadOnly = False

      Using CTX = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = CTX.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ba].[getTaxPeriodTransactions]"

          ' The tax period comes from the parent box's TaxPeriodId and the box from its Id, so the
          ' result covers one box within one period.
          cmd.Parameters.AddWithValue("@TaxPeriodId", parent.TaxPeriodId)
          cmd.Parameters.AddWithValue("@TaxBoxId", parent.Id)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
            ' Each row read becomes one TaxPeriodTransactionInfo built from the same open reader;
            ' an empty result leaves the list empty.
            Do While dr.Read
              Add(TaxPeriodTransactionInfo.GetObject(dr))
            Loop
          End Using
        End Using
      End Using

      ' Returning to read-only after loading means callers cannot add or remove rows.
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
