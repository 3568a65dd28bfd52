' Holds the general ledger default settings as one editable record whose identity is always 1.
' DataPortal_Fetch reads a single row from an expanded view and parses each column from text.
' DataPortal_Update calls a merge stored procedure once for each changed setting, identified by an
' option key string. GetSetting reads one raw option value by key without loading the object. The
' force flags depend on their level properties: CanWriteProperty blocks writing a flag while its
' level is None, the validation rules reset the flag to False, and the update also clears
' ForceProject.
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace GeneralLedger
<Serializable()>
Public Class Defaults
    Inherits CalvefenGeneralBusinessBase(Of Defaults)
    Implements ILockableObject

#Region " Business Methods "

    ''' <summary>
    ''' The settings are one record, so the identity is the constant 1, the same value the ILockable
    ''' Id returns.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' Loaded from the TaxableTaxCodeId column and saved under the TAXABLE_TAX_CODE key.
    ''' </summary>
    Private Shared ReadOnly _TaxableTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxableTaxCode)
    <Validation.Required()>
    Public Property TaxableTaxCode As Integer
        Get
            Return GetProperty(_TaxableTaxCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TaxableTaxCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _NonTaxableTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.NonTaxableTaxCode)
    <Validation.Required()>
    Public Property NonTaxableTaxCode As Integer
        Get
            Return GetProperty(_NonTaxableTaxCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_NonTaxableTaxCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' While this is None, ForceProject cannot be written and is reset to False by
    ''' ValidateProjectLevel and again in DataPortal_Update.
    ''' </summary>
    Private Shared ReadOnly _ProjectLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.ProjectLevel)
    Public Property ProjectLevel As TransactionLevelMethod
        Get
            Return GetProperty(_ProjectLevelProperty)
        End Get
        Set(ByVal value As TransactionLevelMethod)
            SetProperty(_ProjectLevelProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ForceProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceProject)
    Public Property ForceProject As Boolean
        Get
            Return GetProperty(_ForceProjectProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ForceProjectProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' While this is None, ForceAnalysisCode cannot be written and is reset to False by
    ''' ValidateAnalysisLevel.
    ''' </summary>
    Private Shared ReadOnly _AnalysisCodeLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.AnalysisCodeLevel)
    Public Property AnalysisCodeLevel As TransactionLevelMethod
        Get
            Return GetProperty(_AnalysisCodeLevelProperty)
        End Get
        Set(ByVal value As TransactionLevelMethod)
            SetProperty(_AnalysisCodeLevelProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ForceAnalysisCodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceAnalysisCode)
    Public Property ForceAnalysisCode As Boolean
        Get
            Return GetProperty(_ForceAnalysisCodeProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ForceAnalysisCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' No SaveDefault call covers this property. DataPortal_Fetch builds it from the Journal type
    ''' name, the [gl].[Journal] table and its JournalNumber column.
    ''' </summary>
    Private Shared ReadOnly _JournalNumberProperty As PropertyInfo(Of Vision.Platform.Common.TransactionAutoNumber) = RegisterProperty(Of Vision.Platform.Common.TransactionAutoNumber)(Function(c) c.JournalNumber)
    Public Property JournalNumber As Vision.Platform.Common.TransactionAutoNumber
        Get
            Return GetProperty(_JournalNumberProperty)
        End Get
        Set(ByVal value As Vision.Platform.Common.TransactionAutoNumber)
            SetProperty(_JournalNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StandingJournalNumberProperty As PropertyInfo(Of Vision.Platform.Common.TransactionAutoNumber) = RegisterProperty(Of Vision.Platform.Common.TransactionAutoNumber)(Function(c) c.StandingJournalNumber)
    Public Property StandingJournalNumber As Vision.Platform.Common.TransactionAutoNumber
        Get
            Return GetProperty(_StandingJournalNumberProperty)
        End Get
        Set(ByVal value As Vision.Platform.Common.TransactionAutoNumber)
            SetProperty(_StandingJournalNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ShowAutoPostingScreenProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowAutoPostingScreen)
    Public Property ShowAutoPostingScreen As Boolean
        Get
            Return GetProperty(_ShowAutoPostingScreenProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ShowAutoPostingScreenProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _UseCashAccountingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseCashAccounting)
    Public Property UseCashAccounting As Boolean
        Get
            Return GetProperty(_UseCashAccountingProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_UseCashAccountingProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Loaded from TaxOnDebitControl and saved as TAX_ON_DEBIT_CONTROL. It is checked by the
    ''' automatic posting account rule.
    ''' </summary>
    Private Shared ReadOnly _TaxOnDebitProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxOnDebit)
    Public Property TaxOnDebit As Integer
        Get
            Return GetProperty(_TaxOnDebitProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TaxOnDebitProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _TaxOnCreditProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxOnCredit)
    Public Property TaxOnCredit As Integer
        Get
            Return GetProperty(_TaxOnCreditProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TaxOnCreditProperty, value)
        End Set
    End Property


    Private Shared ReadOnly _ProjectNumberProperty As PropertyInfo(Of Vision.Platform.Common.TransactionAutoNumber) = RegisterProperty(Of Vision.Platform.Common.TransactionAutoNumber)(Function(c) c.ProjectNumber)
    Public Property ProjectNumber As Vision.Platform.Common.TransactionAutoNumber
        Get
            Return GetProperty(_ProjectNumberProperty)
        End Get
        Set(ByVal value As Vision.Platform.Common.TransactionAutoNumber)
            SetProperty(_ProjectNumberProperty, value)
        End Set
    End Property

#End Region

#Region " Exposed Method "

    ''' <summary>
    ''' The key goes in as a SQL parameter, and the table and column names are fixed literals. Keys
    ''' are the strings DataPortal_Update writes, such as "FORCE_PROJECT", whose value is stored as
    ''' text like "True". Converting that text to T is left to ScalarCommand.Execute.
    ''' </summary>
    Public Shared Function GetSetting(Of T)(ByVal Key As String) As T
        Dim params As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        params.Add("@OptionKey", Key)
        Return ScalarCommand.Execute(Of T)(String.Format("SELECT {0} FROM {1} WHERE {2} = @OptionKey", "OptionValue", "[gl].[Defaults]", "OptionKey"), params)
    End Function

    ''' <summary>
    ''' Returns the stored value unconverted, as a string.
    ''' </summary>
    Public Shared Function GetSetting(ByVal Key As String) As String
        Return GetSetting(Of String)(Key)
    End Function

#End Region

#Region " Overrides "

    ''' <summary>
    ''' Refuses writes to a force flag while its level is None, so a SetProperty call on that flag
    ''' is rejected. Every other property, and the flags once a level is set, defer to the base
    ''' check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

        If propertyName = _ForceProjectProperty.Name AndAlso ProjectLevel = TransactionLevelMethod.None Then Return False
        If propertyName = _ForceAnalysisCodeProperty.Name AndAlso AnalysisCodeLevel = TransactionLevelMethod.None Then Return False

        Return MyBase.CanWriteProperty(propertyName)

    End Function

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()
        ' Runs when ProjectLevel changes, so that a change to None clears ForceProject at once.
        ValidationRules.AddRule(Of Defaults)(AddressOf ValidateProjectLevel, _ProjectLevelProperty)
        ValidationRules.AddRule(Of Defaults)(AddressOf ValidateAnalysisLevel, _AnalysisCodeLevelProperty)

        ' Both tax control accounts must pass the same automatic posting account rule.
        ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidGeneralLedgerAutomaticPostingAccount, _TaxOnDebitProperty)
        ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidGeneralLedgerAutomaticPostingAccount, _TaxOnCreditProperty)

        ValidationRules.AddRule(AddressOf Validation.CommonRules.ProjectsAreLicensed, _ProjectLevelProperty)

    End Sub

    ''' <summary>
    ''' Always returns True, so it never marks the object invalid and serves only for its side
    ''' effect. BypassPropertyChecks is required because CanWriteProperty refuses ForceProject in
    ''' exactly the state this branch handles.
    ''' </summary>
    Private Shared Function ValidateProjectLevel(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean
        If target.ProjectLevel = TransactionLevelMethod.None Then
            Using target.BypassPropertyChecks
                target.ForceProject = False
            End Using
        End If
        Return True
    End Function

    ''' <summary>
    ''' Mirrors ValidateProjectLevel for the analysis code pair. It needs the bypass for the same
    ''' reason.
    ''' </summary>
    Private Shared Function ValidateAnalysisLevel(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean
        If target.AnalysisCodeLevel = TransactionLevelMethod.None Then
            Using target.BypassPropertyChecks
                target.ForceAnalysisCode = False
            End Using
        End If
        Return True
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Either permission is enough. The call throws only when the user can neither edit nor access,
    ''' although the message always says "Edit".
    ''' </summary>
    Public Shared Function GetObject() As Defaults

        If Not CanEdit() AndAlso Not CanAccess() Then
            Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(Defaults).Name))
        End If
        Return DataPortal.Fetch(Of Defaults)()

    End Function

    ''' <summary>
    ''' The record can only be fetched and updated. New instances are never created.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()
        Throw New NotImplementedException("Cannot create this object")
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads only the first row of [gl].[DefaultsExpanded] and throws DoesNotExistException if the
    ''' view is empty. Every column is read as text and parsed with TryParse. A failed parse yields
    ''' 0 or False rather than an error. For example, "True" loads True, but "1" loads False.
    ''' </summary>
    Private Sub DataPortal_Fetch()

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0}", "[gl].[DefaultsExpanded]")
                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                    If dr.Read = False Then Throw New Core.Exception.DoesNotExistException(Me.GetType())

                    With dr
                        Dim val As Integer
                        ' The val variable is reused for every integer column. This is safe
                        ' because TryParse overwrites it each time, setting it to 0 on failure.
                        Integer.TryParse(.GetString("TaxableTaxCodeId"), val)
                        LoadProperty(_TaxableTaxCodeProperty, val)

                        Integer.TryParse(.GetString("NonTaxableTaxCodeId"), val)
                        LoadProperty(_NonTaxableTaxCodeProperty, val)

                        Integer.TryParse(.GetString("ProjectLevel"), val)
                        ' Converts the parsed integer to the enum, so missing or non-numeric text
                        ' becomes the enum's 0 value.
                        LoadPropertyConvert(Of TransactionLevelMethod, Integer)(_ProjectLevelProperty, val)

                        Dim boolVal As Boolean
                        Boolean.TryParse(.GetString("ForceProject"), boolVal)
                        LoadProperty(_ForceProjectProperty, boolVal)

                        Integer.TryParse(.GetString("AnalysisCodeLevel"), val)
                        LoadPropertyConvert(Of TransactionLevelMethod, Integer)(_AnalysisCodeLevelProperty, val)


                        Boolean.TryParse(.GetString("ForceAnalysisCode"), boolVal)
                        LoadProperty(_ForceAnalysisCodeProperty, boolVal)

                        Boolean.TryParse(.GetString("ShowAutoPostingScreen"), boolVal)
                        LoadProperty(_ShowAutoPostingScreenProperty, boolVal)

                        Boolean.TryParse(.GetString("UseCashAccounting"), boolVal)
                        LoadProperty(_UseCashAccountingProperty, boolVal)

                        Integer.TryParse(.GetString("TaxOnDebitControl"), val)
                        LoadProperty(_TaxOnDebitProperty, val)

                        Integer.TryParse(.GetString("TaxOnCreditControl"), val)
                        LoadProperty(_TaxOnCreditProperty, val)

                        ' These three auto-number properties are built from a type name, table
                        ' name and column name, not from columns of the view.
                        LoadProperty(_JournalNumberProperty, Platform.Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Platform.GeneralLedger.Transaction.Journal).Name, "[gl].[Journal]", "JournalNumber"))
                        LoadProperty(_StandingJournalNumberProperty, Platform.Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Platform.GeneralLedger.Transaction.StandingJournal).Name, "[gl].[StandingJournal]", "StandingJournalNumber"))
                        LoadProperty(_ProjectNumberProperty, Platform.Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Platform.GeneralLedger.Project).Name, "[gl].[Project]", "Code"))

                    End With

                End Using
            End Using
        End Using

    End Sub


    ''' <summary>
    ''' Runs inside a TransactionScope, so all merge calls commit together or none do.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand

                ' basic
                cmd.CommandType = CommandType.StoredProcedure
                ' One stored procedure command is reused for every key, and SaveDefault clears its
                ' parameters before each call.
                cmd.CommandText = "[gl].[mergeDefault]"

                ' LoadProperty is used because CanWriteProperty would refuse this flag while the
                ' level is None.
                If ReadProperty(_ProjectLevelProperty) = TransactionLevelMethod.None AndAlso ReadProperty(_ForceProjectProperty) = True Then
                    LoadProperty(_ForceProjectProperty, False)
                End If

                SaveDefault(cmd, "TAXABLE_TAX_CODE", _TaxableTaxCodeProperty)
                SaveDefault(cmd, "NON_TAXABLE_TAX_CODE", _NonTaxableTaxCodeProperty)
                SaveDefault(cmd, "PROJECT_LEVEL", _ProjectLevelProperty)
                ' The two force flags are sent on every save, dirty or not. A reset made through
                ' LoadProperty or a bypassed setter would otherwise depend on dirty tracking to
                ' reach the database.
                SaveDefault(cmd, "FORCE_PROJECT", _ForceProjectProperty, True)
                SaveDefault(cmd, "ANALYSIS_CODE_LEVEL", _AnalysisCodeLevelProperty)
                SaveDefault(cmd, "FORCE_ANALYSIS_CODE", _ForceAnalysisCodeProperty, True)
                SaveDefault(cmd, "SHOW_AUTO_POSTING_SCREEN", _ShowAutoPostingScreenProperty)
                SaveDefault(cmd, "USE_CASH_ACCOUNTING", _UseCashAccountingProperty)
                SaveDefault(cmd, "TAX_ON_DEBIT_CONTROL", _TaxOnDebitProperty)
                SaveDefault(cmd, "TAX_ON_CREDIT_CONTROL", _TaxOnCreditProperty)

                ' The audit entry is written with Id, which is always 1.
                FieldManager.UpdateChildren()
                Admin.ApplicationLog.WriteEntry(Id, Me.GetType(), ApplicationLogAction.Edit)
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Sends one key/value pair only when the field is dirty or ForceSave is set. Boolean values
    ''' are sent as their ToString text, such as "False", which Boolean.TryParse in DataPortal_Fetch
    ''' reads back. Other types are passed as their own values.
    ''' </summary>
    Private Sub SaveDefault(ByRef cm As SqlClient.SqlCommand, OptionKey As String, optionValue As IPropertyInfo, Optional ForceSave As Boolean = False)
        If FieldManager.IsFieldDirty(optionValue) Or ForceSave Then
            With cm
                .Parameters.Clear()
                .Parameters.AddWithValue("@OptionKey", OptionKey)
                .Parameters.AddWithValue("@OptionValue", CType(If(optionValue.Type Is GetType(Boolean), ReadProperty(optionValue).ToString(), ReadProperty(optionValue)), Object))
                .ExecuteNonQuery()
            End With
        End If
    End Sub

    ''' <summary>
    ''' The defaults record cannot be deleted, and every call throws.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete()
        Throw New NotImplementedException("Cannot delete this object")
    End Sub

#End Region

#Region " ILockable "

    ''' <summary>
    ''' The lock is identified by this fixed description and the Id 1.
    ''' </summary>
    Private ReadOnly Property ILockable_Description As String Implements ILockableObject.Description
        Get
            Return "General Ledger Defaults"
        End Get
    End Property

    Private ReadOnly Property ILockable_Id As Integer Implements ILockableObject.Id
        Get
            Return 1
        End Get
    End Property

#End Region

End Class
End Namespace
