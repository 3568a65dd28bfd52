' Represents one line of a fixed-asset depreciation run: one asset's depreciation for a period. A
' line is either built from a freshly calculated reader row or loaded from a stored one, and it is
' then validated, turned into general ledger postings and saved through stored procedures. The
' book, defaults, transaction number and processed state all come from the run that owns the
' parent DepreciationRunLineList, so a line outside such a list reports book 0 and not processed.
' Units can be edited only when the method code is UOP, and editing them recomputes Amount from
' AmountPerUnit. Once the owning run is processed, every rule defined in this class passes and
' CanWriteProperty refuses every property.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla

Namespace FixedAssets.Transaction

#Region " DepreciationRunLine "

  ''' <summary>
  ''' Serializable so CSLA can move the object through its data portal; instances come only from the
  ''' shared factory methods, because the constructor is private.
  ''' </summary>
  <Serializable>
  Public NotInheritable Class DepreciationRunLine
    Inherits CalvefenGeneralBusinessBase(Of DepreciationRunLine)
    Implements IDepreciationRunTransactionLine, IProcessable

#Region "Properties"

#Region "Database"
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Public ReadOnly Property LineNo As Integer
      Get
        If Not (TypeOf Parent Is DepreciationRunLineList) Then Return 0
        Return CType(Parent, DepreciationRunLineList).IndexOf(Me) + 1
      End Get
    End Property

    Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Project)
    Public Property Project As Integer
      Get
        Return GetProperty(_ProjectProperty)
      End Get
      Set(value As Integer)
        SetProperty(_ProjectProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AnalysisCode)
    Public Property AnalysisCode As Integer
      Get
        Return GetProperty(_AnalysisCodeProperty)
      End Get
      Set(value As Integer)
        SetProperty(_AnalysisCodeProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.StartDate)
    Public ReadOnly Property StartDate As Date
      Get
        Return GetProperty(_StartDateProperty)
      End Get
    End Property

    ''' <summary>
    ''' Has no field of its own, so it always equals TransactionDate.
    ''' </summary>
    Public ReadOnly Property EndDate As Date
      Get
        Return TransactionDate
      End Get
    End Property

    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.TransactionDate)
    Public ReadOnly Property TransactionDate As Date
      Get
        Return GetProperty(_TransactionDateProperty)
      End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)
    <Required(), StringLength(50)>
    Public Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_DescriptionProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Taken from the owning run; GetValueOrDefault turns a missing root into 0, and ValidAmount
    ''' uses that 0 to look up the asset's book.
    ''' </summary>
    Public ReadOnly Property DepreciationBook As Integer
      Get
        Return (RootParent?.DepreciationBook).GetValueOrDefault()
      End Get
    End Property

    Private Shared ReadOnly _DepreciationPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.DepreciationPercentage)
    Public ReadOnly Property DepreciationPercentage As Decimal
      Get
        Return GetProperty(_DepreciationPercentageProperty)
      End Get
    End Property

    Private Shared ReadOnly _AmountPerUnitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.AmountPerUnit)
    Public ReadOnly Property AmountPerUnit As Decimal
      Get
        Return GetProperty(_AmountPerUnitProperty)
      End Get
    End Property

    Private Shared ReadOnly _UnitsProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Units)
    <PositiveRange()>
    Public Property Units As Decimal
      Get
        Return GetProperty(_UnitsProperty)
      End Get
      Set(value As Decimal)
        ' Stored rounded to 4 decimals, away from zero, so 1.23455 becomes 1.2346 before
        ' UpdateAmount multiplies it.
        SetProperty(_UnitsProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
      End Set
    End Property

    Private Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Amount)
    <PositiveRange()>
    Public ReadOnly Property Amount As Decimal
      Get
        Return GetProperty(_AmountProperty)
      End Get
    End Property

    Private Shared ReadOnly _FixedAssetIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.FixedAssetId)
    Public ReadOnly Property FixedAssetId As Integer
      Get
        Return GetProperty(_FixedAssetIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _FixedAssetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.FixedAsset)
    Public ReadOnly Property FixedAsset As String
      Get
        Return GetProperty(_FixedAssetProperty)
      End Get
    End Property

    Private Shared ReadOnly _DepreciationFrequencyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.DepreciationFrequencyId)
    Public ReadOnly Property DepreciationFrequencyId As Integer
      Get
        Return GetProperty(_DepreciationFrequencyIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _FrequencyProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Frequency)
    Public ReadOnly Property Frequency As String
      Get
        Return GetProperty(_FrequencyProperty)
      End Get
    End Property

    Private Shared ReadOnly _DepreciationMethodIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.DepreciationMethodId)
    ''' <summary>
    ''' Plain field rather than a registered property, filled from DepreciationMethodCode in
    ''' OnCreate and OnFetch; CanWriteProperty and UpdateAmount compare it with "UOP".
    ''' </summary>
    Private _depreciationMethodCode As String

    Public ReadOnly Property DepreciationMethodId As Integer
      Get
        Return GetProperty(_DepreciationMethodIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _DepreciationMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.DepreciationMethod)
    Public ReadOnly Property DepreciationMethod As String
      Get
        Return GetProperty(_DepreciationMethodProperty)
      End Get
    End Property

    ''' <summary>
    ''' Looked up in the shared detail cache by FixedAssetId on each access; the rules treat a
    ''' Nothing result as nothing to check.
    ''' </summary>
    Public ReadOnly Property FixedAssetDetails As FixedAssetDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of FixedAssetDetailInfo)(FixedAssetId)
      End Get
    End Property

    Public ReadOnly Property DepreciationBookDetails As DepreciationBookDetailInfo
      Get
        Return RootParent?.DepreciationBookDetails
      End Get
    End Property

#End Region

#Region " Parents "
    ''' <summary>
    ''' The run that owns the parent list, or Nothing when the parent is not a
    ''' DepreciationRunLineList; nearly every setting and state check on this line goes through it.
    ''' </summary>
    Private ReadOnly Property RootParent As IDepreciationRunTransaction
      Get
        Return TryCast(Parent, DepreciationRunLineList)?.RootParent
      End Get
    End Property
#End Region

#Region " Access Levels "

    ''' <summary>
    ''' Backing field for Notes; the property itself is exposed further down as the ITransactionLine
    ''' implementation.
    ''' </summary>
    Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Notes)

#End Region

#End Region

#Region " Methods "

    ''' <summary>
    ''' Re-runs the rules with the OnFetch rule state. The rules below that test RuleState skip
    ''' their side effects (recomputing Amount, copying the analysis code) whenever RuleState
    ''' evaluates as true.
    ''' </summary>
    Friend Sub RunLineValidationRefreshRules()
      CheckRules(ValidationRuleState.OnFetch)
    End Sub

    ''' <summary>
    ''' Adds postings only for company books, as a pair for the same Amount with that amount placed
    ''' in opposite argument positions: an Amount of 250 gives 0/250 on the group's accumulated
    ''' depreciation control account and 250/0 on its depreciation control account. Both carry the
    ''' run's transaction number and type, this line's date and the line's Project. Other books add
    ''' nothing.
    ''' </summary>
    Friend Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As List(Of IPostGLTransactionLine))

      If DepreciationBookDetails.CompanyBook Then

        AutoPostings.Add(GLPosting.NewObject(FixedAssetDetails.Group.AccumulatedDepreciationControl.Id, 0, Amount, "AUTOPOSTING", RootParent.TransactionNumber, "", TransactionDate, RootParent.TransactionType, Project))
        AutoPostings.Add(GLPosting.NewObject(FixedAssetDetails.Group.DepreciationControl.Id, Amount, 0, "AUTOPOSTING", RootParent.TransactionNumber, "", TransactionDate, RootParent.TransactionType, Project))

      End If

    End Sub

    ''' <summary>
    ''' Processed runs make every property read-only. Units is writable only for the UOP method,
    ''' since other methods fix the amount when it is calculated. Everything else is left to the
    ''' base rules.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      If IsProcessed Then
        Return False
      End If
      If propertyName.Equals(_UnitsProperty.Name) AndAlso _depreciationMethodCode <> "UOP" Then Return False
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' Wires the rules to properties. The rules on TransactionDate check the posting date and
    ''' turnover year. The rule on Units is UpdateAmount, so editing Units recalculates Amount,
    ''' which then runs ValidAmount.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of DepreciationRunLine)(AddressOf ValidTransactionDate, _TransactionDateProperty)
      ValidationRules.AddRule(Of DepreciationRunLine)(AddressOf CommonRules.ValidTurnoverYear, _TransactionDateProperty)

      ValidationRules.AddRule(Of DepreciationRunLine)(AddressOf ValidateFixedAsset, _FixedAssetIdProperty, 0)
      ValidationRules.AddRule(Of DepreciationRunLine)(AddressOf ProjectRequired, _ProjectProperty)
      ValidationRules.AddRule(Of DepreciationRunLine)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)

      ValidationRules.AddRule(Of DepreciationRunLine)(AddressOf ValidAmount, _AmountProperty)
      ValidationRules.AddRule(Of DepreciationRunLine)(AddressOf UpdateAmount, _UnitsProperty)

    End Sub

    ''' <summary>
    ''' The common date check applies only to company books. When DepreciationBookDetails is
    ''' Nothing, the null-conditional yields Nothing, which VB's If treats as false, so the rule
    ''' passes.
    ''' </summary>
    Private Shared Function ValidTransactionDate(target As DepreciationRunLine, e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True
      If target.DepreciationBookDetails?.CompanyBook Then
        Return CommonRules.ValidTransactionDate(target, e)
      Else
        Return True
      End If
    End Function

    Private Shared Function UpdateAmount(target As DepreciationRunLine, e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True

      ' RuleState evaluating as true skips the recalculation, so a line refreshed with a rule
      ' state keeps the Amount it was loaded with.
      If target.RuleState Then Return True
      If target._depreciationMethodCode <> "UOP" Then Return True

      ' Amount is read-only, so LoadProperty writes it directly. It is rounded to the company
      ' currency's decimals, away from zero: with 2 decimals, 3.5 units times 12.345 is 43.2075,
      ' stored as 43.21. CheckRules then validates the new amount at once.
      target.LoadProperty(_AmountProperty, Math.Round(target.Units * target.AmountPerUnit, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
      target.CheckRules(_AmountProperty)

      Return True

    End Function

    ''' <summary>
    ''' Fails in two cases: when the asset's book already has automated depreciation records on or
    ''' after this date, or when the summarised amount exceeds the book's maximum allowed
    ''' depreciation. A missing asset or book passes, leaving those errors to other rules.
    ''' </summary>
    Private Shared Function ValidAmount(target As DepreciationRunLine, e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True

      If target.FixedAssetDetails Is Nothing Then Return True

      Dim DepreciationBook = target.FixedAssetDetails.DepreciationBooks.DepreciationBook(target.DepreciationBook)
      If DepreciationBook Is Nothing Then Return True

      Dim AutomatedDepreciation = DepreciationBook.HasAutomatedDepreciationRecords(target.TransactionDate)
      If AutomatedDepreciation Then
        e.Description = "The fixed asset for this depreciation book has automated depreciation records on or after this transaction date"
        Return False
      End If

      ' Asks the parent list for a total for this asset, given this line's number and date.
      ' Without a parent list the result is Nothing; comparing Nothing yields Nothing, which If
      ' treats as false, so the line passes. A total of 1,200 against a maximum of 1,000 fails.
      Dim TransactionAmount = TryCast(target.Parent, DepreciationRunLineList)?.LineSummary(target.FixedAssetId, target.LineNo, target.TransactionDate)
      Dim BookAmount As Decimal = DepreciationBook.MaximumDepreciationAllowed

      If TransactionAmount > BookAmount Then
        e.Description = "Cannot reduce the value of the fixed asset for the depreciation book lower than it's net value"
        Return False
      End If

      Return True

    End Function

    ''' <summary>
    ''' Checks that the cached asset is valid and active. It also copies the asset's analysis code
    ''' onto the line when analysis codes are set per line, which happens only while RuleState is
    ''' false.
    ''' </summary>
    Private Shared Function ValidateFixedAsset(target As DepreciationRunLine, e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True

      If target.FixedAssetDetails Is Nothing Then Return True
      If Not target.FixedAssetDetails.IsValid Then
        e.Description = "This fixed asset does not exist"
        Return False
      End If
      If Not target.FixedAssetDetails.Active Then
        e.Description = "This fixed asset is inactive"
        Return False
      End If

      If target.RuleState Then Return True

      '*****************************************************************
      'Populate the analysis code if it is forced at the line item level
      Dim AnalysisCodeLevel = TryCast(target.Parent, DepreciationRunLineList)?.RootParent?.Defaults.FA.AnalysisCodeLevel
      ' When the line has no root, AnalysisCodeLevel is Nothing, the comparison is not true and
      ' nothing is copied. Setting AnalysisCode through its property makes SetProperty run
      ' AnalysisCodeRequired against the copied value.
      If AnalysisCodeLevel = TransactionLevelMethod.ByLine Then
        target.AnalysisCode = target.FixedAssetDetails.AnalysisCode.Id
      End If
      '*****************************************************************

      Return True

    End Function

    ''' <summary>
    ''' A project is demanded only when the defaults force one at line level. Project is an Integer,
    ''' so "= Nothing" means 0. A line that meets the requirement, or is not subject to it, still
    ''' goes through the common project check.
    ''' </summary>
    Private Shared Function ProjectRequired(target As DepreciationRunLine, e As Csla.Validation.RuleArgs) As Boolean

      If target.IsProcessed Then Return True

      If target?.RootParent?.Defaults.FA.ForceProject Then
        If target?.RootParent?.Defaults.FA.ProjectLevel = TransactionLevelMethod.ByLine AndAlso
           target.Project = Nothing Then
          e.Description = "A project is required"
          Return False
        End If
      End If

      Return CommonRules.ValidProject(target, e)

    End Function

    ''' <summary>
    ''' Mirrors ProjectRequired for analysis codes. It tests the same 0 value and ends in the common
    ''' fixed-asset analysis code check.
    ''' </summary>
    Private Shared Function AnalysisCodeRequired(target As DepreciationRunLine, e As Csla.Validation.RuleArgs) As Boolean

      If target.IsProcessed Then Return True

      If target?.RootParent?.Defaults.FA.ForceAnalysisCode Then
        If target?.RootParent?.Defaults.FA.AnalysisCodeLevel = TransactionLevelMethod.ByLine AndAlso
           target.AnalysisCode = Nothing Then
          e.Description = "An analysis code is required"
          Return False
        End If
      End If

      Return CommonRules.ValidFixedAssetAnalysisCode(target, e)

    End Function

#End Region

#Region " Construction "

    ''' <summary>
    ''' Private, so lines are made only through the data portal; IEditableObject support is switched
    ''' off for every instance.
    ''' </summary>
    Private Sub New()
      Me.DisableIEditableObject = True
    End Sub

#End Region

#Region " Data Access "

#Region " DataPortal "

    ''' <summary>
    ''' Both factories go through FetchChild, and the flag selects the loader: False reads a stored
    ''' line, True builds a new line from a calculated row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As DepreciationRunLine
      Return DataPortal.FetchChild(Of DepreciationRunLine)(edr, False)
    End Function

    Friend Shared Function NewObject(ByVal edr As ExtendedSafeDataReader) As DepreciationRunLine
      Return DataPortal.FetchChild(Of DepreciationRunLine)(edr, True)
    End Function

    ''' <summary>
    ''' Calculated rows go through OnCreate, so they are marked new and inserted on save; stored
    ''' rows go through OnFetch.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, Calculated As Boolean)
      If Calculated Then OnCreate(edr) Else OnFetch(edr)
    End Sub

    Private Sub Child_Create(ByVal edr As ExtendedSafeDataReader)
      OnCreate(edr)
    End Sub

    ''' <summary>
    ''' Insert and update share one merge procedure, which decides between them from the line Id it
    ''' is given.
    ''' </summary>
    Private Sub Child_Insert(ByVal parent As DepreciationRun)
      OnInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(ByVal parent As DepreciationRun)
      OnInsertUpdate(parent)
    End Sub

    Private Sub Child_DeleteSelf(ByVal parent As DepreciationRun)
      OnDeleteSelf(parent)
    End Sub

#End Region

#Region " On "

    ''' <summary>
    ''' Reads the calculated column names DepreciationUnits and DepreciationAmount, fixes the
    ''' description as "Depreciation" and gives the line a provisional Id from GetNextId, which is
    ''' replaced after insert. Project, analysis code and notes are not read here, so they start at
    ''' their defaults. MarkNew ensures the next save inserts the line.
    ''' </summary>
    Private Sub OnCreate(ByVal edr As ExtendedSafeDataReader)

      With edr
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
        LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
        LoadProperty(_DescriptionProperty, "Depreciation")
        LoadProperty(_DepreciationPercentageProperty, .GetDecimal("DepreciationPercentage"))
        LoadProperty(_AmountPerUnitProperty, .GetDecimal("AmountPerUnit"))
        LoadProperty(_UnitsProperty, .GetDecimal("DepreciationUnits"))
        LoadProperty(_AmountProperty, .GetDecimal("DepreciationAmount"))
        LoadProperty(_FixedAssetIdProperty, .GetInteger("FixedAssetId"))
        LoadProperty(_FixedAssetProperty, String.Format("{0} ({1})", .GetString("FixedAssetCode"), .GetString("FixedAssetDescription")))
        LoadProperty(_DepreciationFrequencyIdProperty, .GetInteger("DepreciationFrequencyId"))
        LoadProperty(_FrequencyProperty, .GetString("DepreciationFrequency"))
        LoadProperty(_DepreciationMethodIdProperty, .GetInteger("DepreciationMethodId"))
        LoadProperty(_DepreciationMethodProperty, String.Format("{0} ({1})", .GetString("DepreciationMethodCode"), .GetString("DepreciationMethodDescription")))
        _depreciationMethodCode = .GetString("DepreciationMethodCode")
      End With

      MarkNew()
    End Sub

    ''' <summary>
    ''' Reads the stored column names (Units, Amount, Description, ProjectId, AnalysisCodeId,
    ''' Notes), which differ from the calculated ones in OnCreate. It does not call MarkNew, so a
    ''' fetched line is updated rather than inserted.
    ''' </summary>
    Private Sub OnFetch(ByVal edr As ExtendedSafeDataReader)

      With edr
        LoadProperty(_IdProperty, .GetInteger("DepreciationRunLineId"))
        LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
        LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        LoadProperty(_DepreciationPercentageProperty, .GetDecimal("DepreciationPercentage"))
        LoadProperty(_AmountPerUnitProperty, .GetDecimal("AmountPerUnit"))
        LoadProperty(_UnitsProperty, .GetDecimal("Units"))
        LoadProperty(_AmountProperty, .GetDecimal("Amount"))
        LoadProperty(_FixedAssetIdProperty, .GetInteger("FixedAssetId"))
        LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
        LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
        LoadProperty(_NotesProperty, .GetString("Notes"))
        LoadProperty(_DepreciationFrequencyIdProperty, .GetInteger("DepreciationFrequencyId"))
        LoadProperty(_FixedAssetProperty, String.Format("{0} ({1})", .GetString("FixedAssetCode"), .GetString("FixedAssetDescription")))
        LoadProperty(_FrequencyProperty, .GetString("DepreciationFrequency"))
        LoadProperty(_DepreciationMethodIdProperty, .GetInteger("DepreciationMethodId"))
        LoadProperty(_DepreciationMethodProperty, String.Format("{0} ({1})", .GetString("DepreciationMethodCode"), .GetString("DepreciationMethodDescription")))
        _depreciationMethodCode = .GetString("DepreciationMethodCode")
      End With

    End Sub

    ''' <summary>
    ''' Sends every persisted value to the merge procedure, with LineNo taken from the current list
    ''' position. The Id parameter is InputOutput, so the procedure can hand back the key it
    ''' assigns.
    ''' </summary>
    Private Sub OnInsertUpdate(ByVal parent As DepreciationRun)

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[fa].[mergeDepreciationRunLine]"

          With cmd
            With .Parameters.AddWithValue("@DepreciationRunLineId", Id)
              .Direction = ParameterDirection.InputOutput
            End With
            .Parameters.AddWithValue("@DepreciationRunId", parent.Id)
            .Parameters.AddWithValue("@LineNo", LineNo)
            .Parameters.AddWithValue("@StartDate", StartDate)
            .Parameters.AddWithValue("@TransactionDate", TransactionDate)
            .Parameters.AddWithValue("@FixedAssetId", FixedAssetId)
            .Parameters.AddWithValue("@Description", Description)
            .Parameters.AddWithValue("@DepreciationPercentage", DepreciationPercentage)
            .Parameters.AddWithValue("@Amount", Amount)
            .Parameters.AddWithValue("@AmountPerUnit", AmountPerUnit)
            .Parameters.AddWithValue("@Units", Units)
            .Parameters.AddWithValue("@DepreciationFrequencyId", DepreciationFrequencyId)
            .Parameters.AddWithValue("@DepreciationMethodId", DepreciationMethodId)
            .Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
            .Parameters.AddWithValue("@ProjectId", Project)
            .Parameters.AddWithValue("@Notes", Notes)

            .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

            .ExecuteNonQuery()

            ' Only new lines replace their provisional Id with the returned key; existing lines
            ' keep theirs.
            If IsNew Then
              LoadProperty(_IdProperty, Convert.ToInt32(.Parameters("@DepreciationRunLineId").Value))
            End If
          End With

          ' Saves any child objects held in this line's managed fields, passing the run and this
          ' line as their parents.
          FieldManager.UpdateChildren(parent, Me)
        End Using
      End Using

    End Sub

    ''' <summary>
    ''' Deletes the stored row by this line's Id.
    ''' </summary>
    Private Sub OnDeleteSelf(ByVal parent As DepreciationRun)

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[fa].[deleteDepreciationRunLine]"

          With cmd
            .Parameters.AddWithValue("@DepreciationRunLineId", Me.Id)
            .ExecuteNonQuery()
          End With
        End Using
      End Using

    End Sub

#End Region

#Region " IMREx "

    Private Function ITransactionLineCopy() As ITransactionLine Implements ITransactionLine.Copy
      Throw New NotImplementedException
    End Function

    Private Sub ITransactionLineDoProcess() Implements ITransactionLine.DoProcess

    End Sub

    Property Notes As String Implements ITransactionLine.Notes
      Get
        Return GetProperty(_NotesProperty)
      End Get
      Set(value As String)
        SetProperty(_NotesProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Marks the line dirty so the next save of the run sends it to the merge procedure again.
    ''' </summary>
    Private Sub ITransactionLineMarkAsDirty() Implements ITransactionLine.MarkAsDirty
      MarkDirty(True)
    End Sub

    ''' <summary>
    ''' Both flags come from the owning run. A line without a root reports False for both, so its
    ''' properties stay writable and its rules are checked.
    ''' </summary>
    Public ReadOnly Property IsProcessable As Boolean Implements IProcessable.IsProcessable
      Get
        If RootParent IsNot Nothing Then Return DirectCast(RootParent, IProcessable).IsProcessable
        Return False
      End Get
    End Property

    Public ReadOnly Property IsProcessed As Boolean Implements IProcessable.IsProcessed
      Get
        If RootParent IsNot Nothing Then Return DirectCast(RootParent, IProcessable).IsProcessed
        Return False
      End Get
    End Property

#End Region

#End Region

  End Class

#End Region

End Namespace
