' Exports tax audit data for a financial period range to a file, and each country's subclass
' produces the actual output. NewObject picks the subclass from the database country. Creation
' sets a default folder, a temporary preview path and the current period, then runs validation.
' Saving runs DataPortal_Insert, which calls FetchData to load four named tables into TaxAuditData
' and then calls the subclass's OnExport. SaveExportFile copies a written temporary file to
' FileFolder/FileName and records its bytes, period range and user in the database.
#Region "Imports "

Imports System.IO
Imports System.Data.SqlClient

Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Primitive
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

#End Region


Namespace BusinessActivity

#Region "TaxAudit"
  ''' <summary>
  ''' Provides base tax audit xml export functionalities. This class must be inherited for each country 
  ''' (e.g. SGP, MLS).
  ''' </summary>
  <Serializable()>
  Public Class TaxAudit
    Inherits CalvefenBusinessBase(Of TaxAudit)
    Implements IFinancialPeriodRange

    Friend Const OPENING_BALANCE_TEXT As String = "OPENING BALANCE"

#Region "Private variables"

    ''' <summary>
    ''' Built once in the constructor from the currency's decimal count and used only by
    ''' FormatDecimalAmount.
    ''' </summary>
    Private newDisplayFormat As String

#End Region

#Region " Business Properties and Methods"

    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        ' Every instance reports the same fixed Id of 1, whatever period or file is chosen.
        Return 1
      End Get
    End Property

    Protected Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Country)
    Public ReadOnly Property Country() As String
      Get
        ' Read from the user default manager on each access rather than stored, so it follows the
        ' current database country.
        Return UserDefaultManager.GetManager.CM.DatabaseCountry
      End Get
    End Property

    Protected Shared ReadOnly _FileNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FileName)
    <Required()>
    Public Property FileName() As String
      Get
        Return GetProperty(_FileNameProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_FileNameProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _FileFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FileFolder)
    <Required()>
    Public Property FileFolder() As String
      Get
        Return GetProperty(_FileFolderProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_FileFolderProperty, value)
      End Set
    End Property

    Public ReadOnly Property FullFilePath() As String
      Get
        ' Path.Combine joins the two required properties, so a folder of C:\Out and a name of
        ' a.xml give C:\Out\a.xml; both the file-exists rule and SaveExportFile use this path.
        Return Path.Combine(FileFolder, FileName)
      End Get
    End Property

    Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = _
      RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
    Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IFinancialPeriodRange.PeriodChoice
      Get
        Return GetProperty(_PeriodChoiceProperty)
      End Get
      Set(ByVal value As FinancialPeriodAndDateChoice)
        SetProperty(_PeriodChoiceProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _PeriodFromProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StartPeriod)
    <Required()>
    Public Property StartPeriod() As Integer Implements IFinancialPeriodRange.StartPeriod
      Get
        Return GetProperty(_PeriodFromProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_PeriodFromProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _PeriodToProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EndPeriod)
    <Required()>
    Public Property EndPeriod() As Integer Implements IFinancialPeriodRange.EndPeriod
      Get
        Return GetProperty(_PeriodToProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_PeriodToProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _TaxAuditDataProperty As PropertyInfo(Of DataSet) = RegisterProperty(Of DataSet)(Function(c) c.TaxAuditData)
    Public Property TaxAuditData() As DataSet
      Get
        Return GetProperty(_TaxAuditDataProperty)
      End Get
      Set(ByVal value As DataSet)
        SetProperty(_TaxAuditDataProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _FileNameForPreviewProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FileNameForPreview)
    Public Property FileNameForPreview() As String
      Get
        Return GetProperty(_FileNameForPreviewProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_FileNameForPreviewProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _PreviewModeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PreviewMode)
    Public Property PreviewMode() As Boolean
      Get
        Return GetProperty(_PreviewModeProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_PreviewModeProperty, value)
      End Set
    End Property

    Private Function GetTempFileName() As String
      ' Path.GetTempFileName creates an empty file to reserve a unique name; deleting it and
      ' appending ".XML" yields a fresh path that does not exist on disk yet.
      Dim createdTempFile As String = System.IO.Path.GetTempFileName
      IO.File.Delete(createdTempFile)
      Return String.Format("{0}{1}", createdTempFile, ".XML")
    End Function

    Protected Function FormatDecimalAmount(decimalValueIn As Decimal) As String
      ' With two currency decimals the format is "n2", so 1234.5 becomes "1,234.50" in invariant
      ' culture, and removing the commas leaves "1234.50".
      Return decimalValueIn.ToString(newDisplayFormat, System.Globalization.CultureInfo.InvariantCulture).Replace(",", "")
    End Function

#End Region

#Region " Business Methods "

    Public Shared Function TaxAuditIsAvailable() As Boolean
      Select Case UserDefaultManager.GetManager.CM.DatabaseCountry
        ' Only the SGP and MLS country codes enable the feature; NewObject accepts the same two
        ' codes.
        Case CountryInfo.SGP.Code,
             CountryInfo.MLS.Code
          Return True
        Case Else
          Return False
      End Select
    End Function

    Public Shared Function CanAccess() As Boolean
      ' AndAlso skips the permission lookup entirely when the country does not support tax audits.
      Return TaxAuditIsAvailable AndAlso
             Principal.CurrentPrincipal.CanAccessObject(GetType(TaxAudit).FullName)
    End Function

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName = _PeriodFromProperty.Name OrElse
         propertyName = _PeriodToProperty.Name Then
        ' When the choice is not Custom the range is driven by the choice, so direct edits to
        ' StartPeriod or EndPeriod are refused.
        If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
          Return False
        End If
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Validation "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' Registering the range check on StartPeriod and making EndPeriod depend on it means a
      ' change to either end re-runs the comparison.
      ValidationRules.AddRule(Of TaxAudit)(AddressOf CheckTaxPeriodRange, _PeriodFromProperty, 0)
      ValidationRules.AddDependentProperty(_PeriodToProperty, _PeriodFromProperty)

      ' Checking the file name against FullFilePath depends on both folder and name, hence the
      ' dependency added below, so that changing the folder re-checks the name.
      ValidationRules.AddRule(Of TaxAudit)(AddressOf FileExists, _FileNameProperty, 1)
      ValidationRules.AddRule(Of TaxAudit)(AddressOf PathExists, _FileFolderProperty, 1)
      ValidationRules.AddDependentProperty(_FileFolderProperty, _FileNameProperty)

      ValidationRules.AddRule(Of IFinancialPeriodRange)(AddressOf CommonRules.ValidFinancialPeriod, _PeriodFromProperty)
      ValidationRules.AddRule(Of IFinancialPeriodRange)(AddressOf CommonRules.ValidFinancialPeriod, _PeriodToProperty)

      ' Runs whenever PeriodChoice changes and hands the change to the shared financial period
      ' rule.
      ValidationRules.AddRule(Of TaxAudit)(AddressOf UpdatePeriodChoice, _PeriodChoiceProperty)
    End Sub

    Private Shared Function CheckTaxPeriodRange(target As TaxAudit, e As Csla.Validation.RuleArgs) As Boolean
      ' Equal periods pass; for example StartPeriod 5 with EndPeriod 3 fails, while 3 to 3 is a
      ' valid one-period range.
      If target.StartPeriod > target.EndPeriod Then
        e.Description = "Tax period range is invalid"
        Return False
      End If

      Return True
    End Function

    Private Shared Function UpdatePeriodChoice(target As TaxAudit, e As Csla.Validation.RuleArgs) As Boolean
      ' Property checks are suspended while the shared rule runs, because CanWriteProperty refuses
      ' writes to the period range unless the choice is Custom.
      Using target.BypassPropertyChecks
        Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
      End Using
    End Function

    Private Shared Function FileExists(target As TaxAudit, e As Csla.Validation.RuleArgs) As Boolean
      e.Description = "This file already exists and will be overridden"
      ' As a warning rather than an error, an existing file does not make the object invalid; it
      ' only tells the user the file will be overwritten.
      e.Severity = Csla.Validation.RuleSeverity.Warning

      Return Not (IO.File.Exists(target.FullFilePath))
    End Function

    Private Shared Function PathExists(target As TaxAudit, e As Csla.Validation.RuleArgs) As Boolean
      e.Description = "This path does not exist"
      e.Severity = Csla.Validation.RuleSeverity.Error

      Return IO.Directory.Exists(target.FileFolder)
    End Function

#End Region

#Region " Factory Methods "

    Protected Sub New()
      ' The decimal count is read once here, so a later change to the currency's decimals does not
      ' affect an existing instance.
      newDisplayFormat = "n" + UserDefaultManager.GetManager.CM.Currency.Decimals.ToString()
    End Sub

    Public Shared Function NewObject() As TaxAudit
      Select Case UserDefaultManager.GetManager.CM.DatabaseCountry
        Case CountryInfo.SGP.Code
          Return DataPortal.Create(Of TaxAuditSGP)()
        Case CountryInfo.MLS.Code
          Return DataPortal.Create(Of TaxAuditMLS)()
        Case Else
          ' Any other database country is rejected here, matching what TaxAuditIsAvailable
          ' reports.
          Throw New NotSupportedException("Tax Audit functionality is not available for your country.")
      End Select
    End Function

    Protected Overrides Sub DataPortal_Create()
      ' LoadProperty sets defaults without triggering rules or write checks, so the Custom-only
      ' restriction does not block them.
      LoadProperty(_FileFolderProperty, Environment.GetFolderPath(Environment.SpecialFolder.Personal))
      LoadProperty(_FileNameForPreviewProperty, GetTempFileName)

      ' always default to the current period.
      LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)

      ' validate property after loading them to get custom tax audit status info and validate start and end date.
      ValidationRules.CheckRules(_PeriodChoiceProperty)
      ' Checking the period choice rule first lets it settle the range before the full rule pass
      ' validates the periods, folder and file name.
      ValidationRules.CheckRules()

      MyBase.DataPortal_Create()

    End Sub

#End Region

#Region "Data Access"

    Protected Overrides Sub DataPortal_Insert()
      ' fetch the audit data and export it
      FetchData()
      ' OnExport must be overridden by the country subclass, because the base version throws
      ' NotImplementedException.
      OnExport(PreviewMode)
    End Sub


    Public Sub FetchData()
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlCommand = ctx.Connection.CreateCommand

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ba].[getTaxAudit]"
          ' CommandTimeout is in seconds, so 10 * 60 allows the procedure up to 600 seconds.
          cmd.CommandTimeout = 10 * 60 ' 10 minutes
          cmd.Parameters.AddWithValue("@PeriodFrom", StartPeriod)
          cmd.Parameters.AddWithValue("@PeriodTo", EndPeriod)

          ' The four names are applied in result-set order, and only if the procedure returns
          ' exactly four tables.
          LoadProperty(_TaxAuditDataProperty, LoadDataSet(cmd, _
           "Company", "Purchase", "Supply", "GLData"))

        End Using

      End Using
    End Sub

    Private Shared Function LoadDataSet(cmd As SqlCommand, ParamArray TableNames() As String) As DataSet

      Dim ds As New DataSet

      Using da As New SqlDataAdapter(cmd)
        ' Passthrough keeps the source column names unchanged in the filled tables.
        da.MissingMappingAction = MissingMappingAction.Passthrough

        da.Fill(ds)

        ' When the name count differs from the table count, the adapter's default names such as
        ' Table and Table1 are kept, and code that looks up the tables by the given names will not
        ' find them.
        If Not (TableNames Is Nothing) _
        AndAlso TableNames.Count = ds.Tables.Count Then
          For i = 0 To TableNames.Count - 1
            ds.Tables(i).TableName = TableNames(i)
          Next
        End If

      End Using

      Return ds

    End Function

    ''' <summary>
    ''' Save the xml file, the parameter is the full file name to save
    ''' </summary>
    ''' <param name="tempFileName"></param>
    ''' <remarks></remarks>
    Protected Function SaveExportFile(tempFileName As String) As Boolean

      '' move to download directory
      IO.File.Copy(tempFileName, FullFilePath, True)

      ' After the copy, a record of the export is stored with the period range, the local
      ' timestamp, the current user and the full bytes of the temporary file.
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlCommand = ctx.Connection.CreateCommand

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ba].[addTaxAudit]"
          cmd.Parameters.AddWithValue("@PeriodFrom", StartPeriod)
          cmd.Parameters.AddWithValue("@PeriodTo", EndPeriod)
          cmd.Parameters.AddWithValue("@CreatedDate", DateTime.Now)
          cmd.Parameters.AddWithValue("@UserName", Principal.CurrentPrincipal.UserName)
          cmd.Parameters.AddWithValue("@FileData", IO.File.ReadAllBytes(tempFileName))
          cmd.ExecuteNonQuery()

        End Using

      End Using

    End Function

    Public Overridable Function OnExport(previewOnly As Boolean) As String
      Throw New NotImplementedException("This property should be overridden by the programmer")
    End Function

    ''' <summary>
    ''' Returns Nothing unless a country subclass overrides it.
    ''' </summary>
    Public Overridable Function FilterData() As String
      Return Nothing
    End Function

#End Region

  End Class

#End Region

End Namespace
