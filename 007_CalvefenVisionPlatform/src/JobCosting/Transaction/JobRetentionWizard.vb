' Drives a retention billing wizard. JobRetentionWizard holds the inputs (transaction date,
' numbering mode, analysis code, sales representative, project and reference), and
' JobRetentionWizardInfoList holds the candidate retention rows, each a JobRetentionWizardInfo.
' GetObject checks access and creates a fresh wizard with its numbering and date defaulted, then
' BuildJobRetentionWizardList reads the rows from a stored procedure into SourceList. Changing any
' input clears SourceList, while edits to rows bubble up without clearing it, so the inputs must
' be set before the list is built. An included row must carry a reference when its customer
' requires one.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace JobCosting.Transaction

  <Serializable>
  Public Class JobRetentionWizard

    Inherits CalvefenGeneralBusinessBase(Of JobRetentionWizard)
    Implements Core.ILockableObject

#Region "Business Properties and Methods"

#Region "Properties"


    Private Shared ReadOnly _DefaultsProperty As PropertyInfo(Of DefaultManager) = RegisterProperty(Of DefaultManager)(Function(c) c.Defaults)
    Public ReadOnly Property Defaults() As DefaultManager
      Get
        ' Created on first read and then kept in the field manager, so later reads reuse the same
        ' DefaultManager.
        If Not FieldManager.FieldExists(_DefaultsProperty) Then
          LoadProperty(_DefaultsProperty, New DefaultManager())
        End If
        Return GetProperty(_DefaultsProperty)
      End Get
    End Property

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
    <Required>
    Public Property TransactionDate() As Date
      Get
        Return GetProperty(_TransactionDateProperty)
      End Get
      Set(ByVal value As Date)
        SetProperty(_TransactionDateProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Chosen in DataPortal_Create: retention numbering when the wizard's own auto number generator
    ''' is on, sales invoice numbering otherwise.
    ''' </summary>
    Public Enum TransactionNumbering As Integer
      SalesInvoiceNumbering = 1
      RetentionNumbering = 2
    End Enum

    Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of TransactionNumbering) = RegisterProperty(Of TransactionNumbering)(Function(c) c.TransactionNumber)
    <Required>
    Public Property TransactionNumber As TransactionNumbering
      Get
        Return GetProperty(_TransactionNumberProperty)
      End Get
      Set(ByVal value As TransactionNumbering)
        SetProperty(_TransactionNumberProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
    Public Property AnalysisCode() As Integer
      Get
        Return GetProperty(_AnalysisCodeProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_AnalysisCodeProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
    Public Property SalesRepresentative() As Integer
      Get
        Return GetProperty(_SalesRepresentativeProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_SalesRepresentativeProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
    Public Property Project() As Integer
      Get
        Return GetProperty(_ProjectProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_ProjectProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Empty until BuildJobRetentionWizardList runs, and reset to Nothing by OnPropertyChanged
    ''' whenever another property changes.
    ''' </summary>
    Private Shared ReadOnly _JobRetentionWizardListProperty As PropertyInfo(Of JobRetentionWizardInfoList) = RegisterProperty(Of JobRetentionWizardInfoList)(Function(c) c.SourceList)
    Public ReadOnly Property SourceList As JobRetentionWizardInfoList
      Get
        Return GetProperty(_JobRetentionWizardListProperty)
      End Get
    End Property

    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    <StringLength(25)>
    Public Property Reference As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
      Set(value As String)
        SetProperty(_ReferenceProperty, value)
      End Set
    End Property

#End Region

    Protected Overrides Sub OnPropertyChanged(propertyName As String)
      MyBase.OnPropertyChanged(propertyName)
      ' Any other property change discards the fetched rows, so they must be rebuilt for the new
      ' inputs. The guard also stops the SetProperty below, which raises a change of this very
      ' property, from clearing again in a loop.
      If Not propertyName.Equals(_JobRetentionWizardListProperty.Name) Then
        SetProperty(_JobRetentionWizardListProperty, Nothing)
      End If
    End Sub

    Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
      MyBase.OnChildChanged(e)
      ' Edits inside a row, such as ticking Include, are reported under the list's own name, which
      ' the OnPropertyChanged guard skips, so they mark the wizard changed without discarding the
      ' list.
      If TypeOf e.ChildObject Is JobRetentionWizardInfoList OrElse TypeOf e.ChildObject Is JobRetentionWizardInfo Then
        PropertyHasChanged(_JobRetentionWizardListProperty.Name)
      End If
    End Sub

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean


      ' A level of None makes analysis code and sales rep read-only. Project is writable only when
      ' it is forced.
      If propertyName.Equals(_AnalysisCodeProperty.Name) AndAlso Me.Defaults.DR.AnalysisCodeLevel = Enumerations.TransactionLevelMethod.None Then
        Return False
      End If

      If propertyName.Equals(_SalesRepresentativeProperty.Name) AndAlso Me.Defaults.DR.SalesRepLevel = Enumerations.TransactionLevelMethod.None Then
        Return False
      End If

      ' ValueRequired also demands a project only under ForceProject, so Project is writable
      ' exactly when it is required.
      If propertyName.Equals(_ProjectProperty.Name) AndAlso Not (Me.Defaults.DR.ForceProject) Then
        Return False
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

#Region "Validation Rules"

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ValidationRules.AddRule(Of JobRetentionWizard)(AddressOf Validation.CommonRules.ValidTransactionDate, _TransactionDateProperty)
      ValidationRules.AddRule(Of JobRetentionWizard)(AddressOf Validation.CommonRules.ValidTurnoverYear, _TransactionDateProperty)
      ' One shared rule checks all three integer fields; it reads the value by property name and
      ' picks the matching Force flag.
      ValidationRules.AddRule(Of JobRetentionWizard)(AddressOf ValueRequired, _AnalysisCodeProperty)
      ValidationRules.AddRule(Of JobRetentionWizard)(AddressOf ValueRequired, _SalesRepresentativeProperty)
      ValidationRules.AddRule(Of JobRetentionWizard)(AddressOf ValueRequired, _ProjectProperty)

      ValidationRules.AddRule(Of JobRetentionWizard)(AddressOf ValidTransactionNumbering, _TransactionNumberProperty)

    End Sub

    Private Shared Function ValidTransactionNumbering(ByVal target As JobRetentionWizard, e As Csla.Validation.RuleArgs) As Boolean
      'Input on SalesInvoice transaction number is not allowed, uses auto depending on Retention or SalesInvoice AutoNumbering is setup
      If TransactionAutoNumber.UseAutoGenerator(GetType(JobRetentionWizard)) OrElse TransactionAutoNumber.UseAutoGenerator(GetType(Debtors.Transaction.SalesInvoice)) Then Return True

      e.Description = "Please activate auto numbering for job retention"
      e.Severity = Csla.Validation.RuleSeverity.Error
      Return False
    End Function

    Private Shared Function ValueRequired(ByVal target As JobRetentionWizard, e As Csla.Validation.RuleArgs) As Boolean

      ' CallByName reads the property named by the rule at run time, so one function serves every
      ' Integer property it is registered on.
      Dim value As Integer = Convert.ToInt32(CallByName(target, e.PropertyName, CallType.Get))

      e.Description = $"{e.PropertyName.ToFriendlyName} requires a value"

      ' A value of zero fails only when the matching Force flag is on. For example, ForceProject
      ' set with Project 0 fails with the project message, while Project 0 with ForceProject off
      ' passes. Any property name not listed passes.
      Select Case e.PropertyName
        Case _AnalysisCodeProperty.Name
          Return (Not target.Defaults.DR.ForceAnalysisCode OrElse value <> 0)
        Case _ProjectProperty.Name
          Return (Not target.Defaults.DR.ForceProject OrElse value <> 0)
        Case _SalesRepresentativeProperty.Name
          Return (Not target.Defaults.DR.ForceSalesRep OrElse value <> 0)
      End Select

      Return True

    End Function

#End Region

#End Region

#Region "Factory Methods"

    Private Sub New()
      ' Prevent direct creation
    End Sub

    ''' <summary>
    ''' Checks access first, then creates rather than fetches: DataPortal.Create runs
    ''' DataPortal_Create, so nothing is read from storage here.
    ''' </summary>
    Public Shared Function GetObject() As JobRetentionWizard
      If Not CanAccess() Then
        Throw New System.Security.SecurityException($"User not authorised to {"Edit"} a {GetType(JobRetentionWizard).Name}")
      End If

      Return DataPortal.Create(Of JobRetentionWizard)()
    End Function

    Protected Overrides Sub DataPortal_Create()
      If TransactionAutoNumber.UseAutoGenerator(Me.GetType) Then
        Me.LoadProperty(_TransactionNumberProperty, TransactionNumbering.RetentionNumbering)
      Else
        Me.LoadProperty(_TransactionNumberProperty, TransactionNumbering.SalesInvoiceNumbering)
      End If

      ' The transaction date starts at the system date from the current user's default manager,
      ' before the base create runs.
      LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

      MyBase.DataPortal_Create()

    End Sub

    ''' <summary>
    ''' Fetches the retention rows afresh, copying the current Reference into each row. Call it
    ''' after setting the wizard's inputs, because changing any of them clears the list again.
    ''' </summary>
    Public Sub BuildJobRetentionWizardList()
      SetProperty(_JobRetentionWizardListProperty, JobRetentionWizardInfoList.GetList(Reference))
    End Sub

#End Region

    Private ReadOnly Property Description As String Implements Core.ILockableObject.Description
      Get
        Return "Periodic Bill Processing"
      End Get
    End Property

    ''' <summary>
    ''' Every instance reports the same Id 1 and the same fixed description, so all wizards present
    ''' one identity to ILockableObject.
    ''' </summary>
    Private ReadOnly Property LockableId As Integer Implements Core.ILockableObject.Id
      Get
        Return 1
      End Get
    End Property
  End Class

  ''' <summary>
  ''' One retention row offered by the wizard. The user sets Include and Reference; everything else
  ''' is loaded once from the reader.
  ''' </summary>
  <Serializable>
  Public Class JobRetentionWizardInfo
    Inherits CalvefenBusinessBase(Of JobRetentionWizardInfo)

#Region "Properties and Methods"

    ''' <summary>
    ''' Id, account number and account name are plain fields rather than registered properties, and
    ''' Child_Fetch sets them directly.
    ''' </summary>
    Private _Id As Integer
    Private Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CustomerId)
    Private _accountNumber As String
    Private _accountName As String
    Private Shared ReadOnly _JobCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobCode)
    Private Shared ReadOnly _JobDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobDescription)
    Private Shared ReadOnly _referenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    Private Shared ReadOnly _DueDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DueDate)
    Private Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Amount)
    Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
    Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
    Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property CustomerId As Integer
      Get
        Return GetProperty(_CustomerIdProperty)
      End Get
    End Property

    Public ReadOnly Property AccountNumber As String
      Get
        Return _accountNumber
      End Get
    End Property

    Public ReadOnly Property AccountName As String
      Get
        Return _accountName
      End Get
    End Property

    Public ReadOnly Property JobCode As String
      Get
        Return GetProperty(_JobCodeProperty)
      End Get
    End Property

    Public ReadOnly Property JobDescription As String
      Get
        Return GetProperty(_JobDescriptionProperty)
      End Get
    End Property

    <StringLength(25)>
    Public Property Reference As String
      Get
        Return GetProperty(_referenceProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_referenceProperty, value)
      End Set
    End Property

    Public ReadOnly Property DueDate As Date
      Get
        Return GetProperty(_DueDateProperty)
      End Get
    End Property

    Public ReadOnly Property Amount As Decimal
      Get
        Return GetProperty(_AmountProperty)
      End Get
    End Property

    Public ReadOnly Property TaxCode As Integer
      Get
        Return GetProperty(_TaxCodeProperty)
      End Get
    End Property

    Public ReadOnly Property Project As Integer
      Get
        Return GetProperty(_ProjectProperty)
      End Get
    End Property


    Public Property Include As Boolean
      Get
        Return GetProperty(_IncludeProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_IncludeProperty, value)
      End Set
    End Property

    Private _group As Integer
    Public ReadOnly Property Group As Integer
      Get
        Return _group
      End Get
    End Property

    Private _industry As Integer
    Public ReadOnly Property Industry As Integer
      Get
        Return _industry
      End Get
    End Property

    Private _territory As Integer
    Public ReadOnly Property Territory As Integer
      Get
        Return _territory
      End Get
    End Property

    Private _sortCode As Integer
    Public ReadOnly Property SortCode As Integer
      Get
        Return _sortCode
      End Get
    End Property

#End Region

#Region "Validation Rules"

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ValidationRules.AddRule(Of JobRetentionWizardInfo)(AddressOf ReferenceRequired, _referenceProperty)
      ' Include is made a dependency of Reference, so toggling Include reruns ReferenceRequired.
      ValidationRules.AddDependentProperty(_IncludeProperty, _referenceProperty)

    End Sub

    Private Shared Function ReferenceRequired(ByVal target As JobRetentionWizardInfo, e As Csla.Validation.RuleArgs) As Boolean

      ' Customer details are fetched every time the rule runs, which is on each change of
      ' Reference or Include.
      Dim custInfo As CustomerDetailInfo = CustomerDetailInfo.GetObject(target.CustomerId)
      ' Fails only when all four conditions hold. An included row for a customer that requires
      ' references, with a Reference of only spaces, fails; the same row left unticked passes.
      If target.Include AndAlso custInfo.IsValid AndAlso custInfo.ReferenceRequired AndAlso String.IsNullOrWhiteSpace(target.Reference) Then
        e.Description = "Reference requires a value"
        Return False
      End If

      Return True

    End Function

#End Region

#Region "Factory Methods"

    Private Sub New()
      ' Prevent direct creation
    End Sub

    Friend Shared Function GetObject(edr As ExtendedSafeDataReader, ByVal Reference As String) As JobRetentionWizardInfo
      Return DataPortal.FetchChild(Of JobRetentionWizardInfo)(edr, Reference)
    End Function

    Private Sub Child_Fetch(edr As ExtendedSafeDataReader, ByVal Reference As String)

      With edr
        _Id = .GetInteger("RetentionId")
        _accountNumber = .GetString("Code")
        _accountName = .GetString("Name")
        LoadProperty(_CustomerIdProperty, .GetValue("CustomerId"))
        LoadProperty(_JobCodeProperty, .GetString("JobCode"))
        LoadProperty(_JobDescriptionProperty, .GetString("JobDescription"))
        LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
        LoadProperty(_AmountProperty, .GetDecimal("Amount"))
        LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
        LoadProperty(_DueDateProperty, .GetDateTime("DueOn"))
        ' Every row starts with the wizard's Reference, passed down through GetList.
        LoadProperty(_referenceProperty, Reference)
        ' Rows start unticked, so ReferenceRequired passes for every row when the rules are first
        ' checked.
        LoadProperty(_IncludeProperty, False)
        ' Rules run at load, so each row starts with its rules checked before the user edits
        ' anything.
        CheckRules()

      End With

    End Sub

#End Region

  End Class

  <Serializable>
  Public Class JobRetentionWizardInfoList
    Inherits CalvefenBusinessListBase(Of JobRetentionWizardInfoList, JobRetentionWizardInfo)

#Region "Factory Methods"

    Private Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Called by BuildJobRetentionWizardList; Reference is passed down so every row gets it as its
    ''' initial value.
    ''' </summary>
    Public Shared Function GetList(ByVal Reference As String) As JobRetentionWizardInfoList
      Return DataPortal.FetchChild(Of JobRetentionWizardInfoList)(Reference)
    End Function

    Private Sub Child_Fetch(ByVal Reference As String)
      ' List events stay off while rows are added and are turned back on once the reader is done.
      Me.RaiseListChangedEvents = False

      ' Uses the company connection of the Platform type and runs the stored procedure with no
      ' parameters, adding one JobRetentionWizardInfo for each row it returns.
      Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[jc].[getRetentionsWizard]"
          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While edr.Read
              Me.Add(JobRetentionWizardInfo.GetObject(edr, Reference))
            End While
          End Using
        End Using
      End Using

      Me.RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
