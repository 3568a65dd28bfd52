Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Validation
Imports Csla

Namespace BusinessActivity.Transaction

  ''' <summary>
  ''' Editable root object for closing a tax period. GetObject loads all of it at once. A plain Save
  ''' stores its values only. Process saves it with the processing flag set, so the close procedure
  ''' performs the close rather than only storing values.
  ''' </summary>
  <Serializable()> _
  Public Class CloseTaxPeriod
    Inherits CalvefenBusinessBase(Of CloseTaxPeriod)
    Implements ILockableObject

#Region "Business Methods"
    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Private _Year As String
    Public ReadOnly Property Year() As String
      Get
        Return _Year
      End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String
      Get
        Return _Description
      End Get
    End Property

    Private _StartDate As Date
    Public ReadOnly Property StartDate() As Date
      Get
        Return _StartDate
      End Get
    End Property

    Private _EndDate As Date
    Public ReadOnly Property EndDate() As Date
      Get
        Return _EndDate
      End Get
    End Property

    Private _Tax As Boolean
    Public ReadOnly Property Tax() As Boolean
      Get
        Return _Tax
      End Get
    End Property

    Private _Payroll As Boolean
    Public ReadOnly Property Payroll() As Boolean
      Get
        Return _Payroll
      End Get
    End Property

    Private _WithHolding As Boolean
    Public ReadOnly Property WithHolding() As Boolean
      Get
        Return _WithHolding
      End Get
    End Property

    ''' <summary>
    ''' Holds the criteria flag the object was fetched with, not a database column, so a later save
    ''' uses the same cash-accounting mode that chose which ids filled PostTaxIds.
    ''' </summary>
    Private _cashAccounting As Boolean
    Public ReadOnly Property CashAccounting As Boolean
      Get
        Return _cashAccounting
      End Get
    End Property

    ''' <summary>
    ''' Tax boxes loaded from the second result set. FieldManager.UpdateChildren saves them after
    ''' the close procedure runs, and each box merges its totals for this period.
    ''' </summary>
    Private Shared ReadOnly TaxBoxLinesProperty As PropertyInfo(Of TaxBoxList) = RegisterProperty(Of TaxBoxList)(Function(c) c.TaxBoxLines)
    Public ReadOnly Property TaxBoxLines() As TaxBoxList
      Get
        Return GetProperty(TaxBoxLinesProperty)
      End Get
    End Property

    Private _postGLIds As IList(Of Int32)
    Public ReadOnly Property PostGLIds As IList(Of Int32)
      Get
        Return _postGLIds
      End Get
    End Property

    Private _postTaxIds As IList(Of Int32)
    Public ReadOnly Property PostTaxIds As IList(Of Int32)
      Get
        Return _postTaxIds
      End Get
    End Property

    ''' <summary>
    ''' Transactions read from the fifth and last result set of the fetch procedure.
    ''' </summary>
    Private Shared ReadOnly TaxPeriodTransactionsProperty As PropertyInfo(Of TaxPeriodTransactionInfoList) = RegisterProperty(Of TaxPeriodTransactionInfoList)(Function(c) c.TaxPeriodTransactions)
    Public ReadOnly Property TaxPeriodTransactions() As TaxPeriodTransactionInfoList
      Get
        Return GetProperty(TaxPeriodTransactionsProperty)
      End Get
    End Property

    ''' <summary>
    ''' Overridden to return True. Authorisation for this class is enforced by the explicit
    ''' CanAccess checks in Save and GetObject.
    ''' </summary>
    Protected Overrides ReadOnly Property BypassSecurityChecks As Boolean
      Get
        Return True
      End Get
    End Property

    Private Property IsProcessing As Boolean = False

    ''' <summary>
    ''' Set on the object returned by Save inside Process. Once True, both Process and
    ''' DataPortal_Update refuse to run on that instance.
    ''' </summary>
    Private _isProcessed As Boolean = False
    Public ReadOnly Property IsProcessed As Boolean
      Get
        Return _isProcessed
      End Get
    End Property

    ''' <summary>
    ''' Checks authorisation before the base save, so an unauthorised user gets a SecurityException
    ''' before any data portal call is made.
    ''' </summary>
    Public Overrides Function Save() As CloseTaxPeriod
      If Not CanAccess() Then
        Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(CloseTaxPeriod).Name))
      End If
      Return MyBase.Save()
    End Function

    ''' <summary>
    ''' The order matters. It refuses processed or deleted objects, validates, raises IsProcessing,
    ''' and forces the object dirty so Save runs the update even when nothing was edited. It then
    ''' flags the returned instance as processed. Callers should use the returned object in place of
    ''' this one.
    ''' </summary>
    Public Function Process() As CloseTaxPeriod
      If Me.IsProcessed Then
        Throw New InvalidOperationException(String.Format("You cannot process a {0} when it has already been processed.", Me.GetType.Name))
      End If
      If Me.IsDeleted Then
        Throw New InvalidOperationException(String.Format("You cannot process a {0} when it has been flagged for deletion", Me.GetType.Name))
      End If
      ' Apply first level rules and Validate the task immediately
      Me.CheckRules()
      Try
        Me.IsProcessing = True
        ' Apply first level rules to the task so it takes into account that it's being processed.
        Me.MarkDirty(True)
        ' Save reaches DataPortal_Update, which sees IsProcessing and calls OnInsertUpdate(True).
        Dim result As CloseTaxPeriod = Me.Save()
        ' The flag is set on the result rather than on Me because Save returns the object that
        ' comes back from the data portal, which need not be this instance.
        result._isProcessed = True
        Return result
      Catch ex As System.Exception
        ' On failure the processing flag is cleared, so a later plain Save only stores values. The
        ' exception is rethrown unchanged.
        Me.IsProcessing = False
        Throw
      End Try
    End Function

#End Region

#Region "Constuctors"
    ''' <summary>
    ''' Protected so that instances are created through GetObject and the data portal.
    ''' </summary>
    Protected Sub New()
      ' require use via factory method
    End Sub
#End Region

#Region "Factory Methods"
    ''' <summary>
    ''' The Boolean criterion selects cash-accounting mode. It is passed to the fetch procedure and
    ''' decides which id column fills PostTaxIds.
    ''' </summary>
    Public Shared Function GetObject(ByVal UseCashAccounting As Boolean) As CloseTaxPeriod
      If Not CanAccess() Then
        Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(CloseTaxPeriod).Name))
      End If
      Return Csla.DataPortal.Fetch(Of CloseTaxPeriod)(New Csla.SingleCriteria(Of CloseTaxPeriod, Boolean)(UseCashAccounting))
    End Function

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of CloseTaxPeriod, Boolean))

      ' Reads five result sets in a fixed order: the period header row, tax boxes, GL posting ids,
      ' tax posting ids, then period transactions. Each NextResult call must match that order.
      Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
          With cmd
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[ba].[getTaxPeriodCloseData]"
            .CommandTimeout = Database.DefaultExtendedCommandTimeOut
            .Parameters.AddWithValue("@UseCashAccounting", criteria.Value)
            Using dbData As ExtendedSafeDataReader = New ExtendedSafeDataReader(.ExecuteReader)
              If Not (dbData Is Nothing) Then
                With dbData
                  ' An empty first result set means there is no period to close, and it is
                  ' reported as DoesNotExistException.
                  If Not (.Read) Then
                    Throw New DoesNotExistException(GetType(CloseTaxPeriod))
                  Else
                    Me._cashAccounting = criteria.Value
                    Me._Id = .GetInteger("TaxPeriodId")
                    Me._Year = .GetString("YearDescription")
                    Me._Tax = .GetBoolean("Tax")
                    Me._Payroll = .GetBoolean("Payroll")
                    Me._WithHolding = .GetBoolean("WithHolding")
                    Me._Description = .GetString("Description")
                    Me._StartDate = .GetDateTime("StartDate")
                    Me._EndDate = .GetDateTime("EndDate")

                    .NextResult()
                    ' TaxBoxList.GetList is given the shared reader, positioned on the second
                    ' result set, and reads its rows.
                    Me.LoadProperty(Of TaxBoxList)(TaxBoxLinesProperty, TaxBoxList.GetList(dbData))

                    .NextResult()
                    Dim postingids As New List(Of Int32)
                    While .Read
                      postingids.Add(.GetInteger("TransactionId"))
                    End While
                    _postGLIds = postingids.AsReadOnly

                    .NextResult()
                    postingids = New List(Of Int32)
                    While .Read
                      ' Under cash accounting a row contributes its SourceId, otherwise its
                      ' TransactionId. For example, a row with TransactionId 10 and SourceId 4
                      ' adds 4 when cash accounting is on and 10 when it is off.
                      If criteria.Value Then
                        postingids.Add(.GetInteger("SourceId"))
                      Else
                        postingids.Add(.GetInteger("TransactionId"))
                      End If

                    End While
                    _postTaxIds = postingids.AsReadOnly

                    .NextResult()
                    Me.LoadProperty(Of TaxPeriodTransactionInfoList)(TaxPeriodTransactionsProperty, TaxPeriodTransactionInfoList.GetList(dbData))

                  End If
                End With
              End If
            End Using
          End With
        End Using
      End Using
      ' Validation runs after loading, using the fetch rule state. It is reached only when a
      ' header row exists, because the empty case throws first.
      Me.CheckRules(Validation.ValidationRuleState.OnFetch)
    End Sub

#End Region

#Region "Data Methods"
    ''' <summary>
    ''' Runs inside a TransactionScope with a 720-second timeout, so the close procedure and the
    ''' child box saves share one transaction.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope, 720)> _
    Protected Overrides Sub DataPortal_Update()
      ' Refuses to save an instance that Process has already marked as processed.
      If Me.IsProcessed Then
        Throw New InvalidOperationException(String.Format("You cannot process a {0} when it has already been processed.", Me.GetType.Name))
      End If

      If Me.IsProcessing Then
        Me.OnInsertUpdate(True)
      Else
        Me.OnInsertUpdate(False)
      End If
    End Sub

    ''' <summary>
    ''' Calls the close procedure, then saves the child boxes and writes a Process or Edit log
    ''' entry, all inside the same connection manager scope.
    ''' </summary>
    Private Sub OnInsertUpdate(ByVal processing As Boolean)
      Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
          With cmd
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[ba].[closeTaxPeriod]"
            ' Fixed 600-second command timeout for the close procedure.
            .CommandTimeout = 600
            With .Parameters
              .AddWithValue("@TaxPeriodId", Me.Id)
              .AddWithValue("@UseCashAccounting", Me.CashAccounting)
              ' SaveOnly is the inverse of processing: True for a plain Save, False when called
              ' through Process.
              .AddWithValue("@SaveOnly", Not processing)
              ' Ids are de-duplicated and joined with commas, so ids 5, 7, 5 become "5,7" for the
              ' table parameter.
              .AddTableParameter("@PostGLIds", Me._postGLIds.Distinct().ToList().ConvertAll(Of String)(Function(i) i.ToString).ToDelimeterSeparatedString(","))
              .AddTableParameter("@PostTaxIds", Me._postTaxIds.Distinct.ToList.ConvertAll(Of String)(Function(i) i.ToString).ToDelimeterSeparatedString(","))
              .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal().UserName)
              .AddWithValue("@ApplicationKey", "<application-key>")
            End With
            .ExecuteNonQuery()
          End With
        End Using

        'update the childen
        FieldManager.UpdateChildren(Me)

        'update application log
        If processing Then
          ' A save made through Process is logged as Process, and a plain save is logged as Edit.
          ApplicationLog.WriteEntry(Me.Id, Me.GetType, Enumerations.ApplicationLogAction.Process)
        Else
          ApplicationLog.WriteEntry(Me.Id, Me.GetType, Enumerations.ApplicationLogAction.Edit)
        End If

      End Using

    End Sub

#End Region

#Region "ILockableObject"
    ''' <summary>
    ''' Fixed description that this class reports through ILockableObject.
    ''' </summary>
    Private ReadOnly Property LockableDescription As String Implements ILockableObject.Description
      Get
        Return "Close Tax Period"
      End Get
    End Property

    ''' <summary>
    ''' Constant 1, so every instance of this class reports the same ILockableObject id.
    ''' </summary>
    Private ReadOnly Property LockableId As Integer Implements ILockableObject.Id
      Get
        Return 1
      End Get
    End Property

#End Region

  End Class
End Namespace
