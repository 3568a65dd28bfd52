' Holds one fixed asset's settings in one depreciation book as an importable CSLA business object.
' It is loaded by asset and book from [fa].[FixedAssetDepreciationBookExport], or created with
' those keys when no row is stored. Settings live in registered properties, and business rules run
' by priority whenever a property changes. Update rules use LoadProperty to fill dependent values
' such as days, months, percentage and end date without starting further rules, and check rules on
' the same property run before or after them according to their priority. Method and book details
' come from a shared cache keyed by id, and the duplicate check reads the sibling rows of the
' parent list.
Option Explicit On
Option Strict On

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.FixedAssets
Imports System.Data.SqlClient
Imports Csla

Namespace Import
''' <summary>
''' Marked Serializable so instances and their state can be passed through the CSLA data portal.
''' </summary>
<Serializable()> _
Public Class FixedAssetDepreciationBookImport
    Inherits ImportBusinessBase(Of FixedAssetDepreciationBookImport)

#Region " Business Properties "

    ''' <summary>
    ''' Row identity that overrides the base Id. It is only ever loaded, either from the fetched
    ''' FixedAssetDepreciationBookID column or from GetNextId when a new row is created.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
              RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Copied from the fetch criteria before the query runs, so it is set on both the fetched path
    ''' and the newly created path.
    ''' </summary>
    Private Shared ReadOnly _AllowNewProperty As PropertyInfo(Of Boolean) = _
           RegisterProperty(Of Boolean)(Function(c) c.AllowNew)
    Private ReadOnly Property AllowNew() As Boolean
        Get
            Return GetProperty(_AllowNewProperty)
        End Get
    End Property

    ''' <summary>
    ''' Asset key of the row. Together with the depreciation book it forms the lookup key of the
    ''' fetch and of the duplicate check over the parent list. CanWriteProperty reports it as not
    ''' writable.
    ''' </summary>
    Private Shared ReadOnly _FixedAssetProperty As PropertyInfo(Of Integer) = _
             RegisterProperty(Of Integer)(Function(c) c.FixedAssetCode)
    <Required(), RequiredForUpdate(), RequiredForNew(), ImportProperty("@FixedAssetId", "Calvefen.Vision.WinUI.Controls.RepositoryItemFixedAssetLookupEdit")> _
    Public Property FixedAssetCode() As Integer
        Get
            Return GetProperty(_FixedAssetProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_FixedAssetProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Book id as fetched, loaded from the same column as DepreciationBook and not changed
    ''' afterwards. CheckDepreciationBook compares against it to tell whether the book differs from
    ''' what is stored. The create path leaves it at its default of 0.
    ''' </summary>
    Private Shared ReadOnly _OriginalDepreciationBookProperty As PropertyInfo(Of Integer) = _
          RegisterProperty(Of Integer)(Function(c) c.OriginalDepreciationBook)
    Private ReadOnly Property OriginalDepreciationBook() As Integer
        Get
            Return GetProperty(_OriginalDepreciationBookProperty)
        End Get
    End Property

    ''' <summary>
    ''' Book key of the row. CanWriteProperty reports it as not writable, and the existence, change
    ''' and duplicate checks are all registered on it.
    ''' </summary>
    Private Shared ReadOnly _DepreciationBookProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.DepreciationBook)
    <Required(), RequiredForUpdate(), RequiredForNew(), ImportProperty("@DepreciationBookId", "Calvefen.Vision.WinUI.Controls.RepositoryItemDepreciationBookLookupEdit")> _
    Public Property DepreciationBook() As Integer
        Get
            Return GetProperty(_DepreciationBookProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_DepreciationBookProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DepreciationMethodProperty As PropertyInfo(Of Integer) = _
           RegisterProperty(Of Integer)(Function(c) c.DepreciationMethod)
    ''' <summary>
    ''' Required for new rows but, unlike the asset and book, carries no RequiredForUpdate. A change
    ''' first runs the existence check, then UpdateDepreciationMethod resets dependent values, and
    ''' then the percentage, term and units checks judge the result.
    ''' </summary>
    <Required(), RequiredForNew(), ImportProperty("@DepreciationMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemDepreciationMethodLookupEdit")> _
    Public Property DepreciationMethod() As Integer
        Get
            Return GetProperty(_DepreciationMethodProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_DepreciationMethodProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Must stay at 0 for the manual, immediate write off and no depreciation methods.
    ''' UpdateDepreciationMethod loads 0 for those same three method types.
    ''' </summary>
    Private Shared ReadOnly _FinalRoundingAmountProperty As PropertyInfo(Of Decimal) = _
         RegisterProperty(Of Decimal)(Function(c) c.FinalRoundingAmount)
    <PositiveRange(), ImportProperty("@FinalRoundingAmount")> _
    Public Property FinalRoundingAmount() As Decimal
        Get
            Return GetProperty(_FinalRoundingAmountProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_FinalRoundingAmountProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SalvageValueProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.SalvageValue)
    <PositiveRange(), ImportProperty("@SalvageValue")> _
    Public Property SalvageValue() As Decimal
        Get
            Return GetProperty(_SalvageValueProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_SalvageValueProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DepreciationYearsProperty As PropertyInfo(Of Decimal) = _
              RegisterProperty(Of Decimal)(Function(c) c.DepreciationYears)
    <PositiveRange(), ImportProperty("@DepreciationYears")> _
    Public Property DepreciationYears() As Decimal
        Get
            Return GetProperty(_DepreciationYearsProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_DepreciationYearsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Months and days are changed through LoadProperty by fetch and by the term, percentage and
    ''' method rules. Each is derived from the years value or from one another.
    ''' </summary>
    Private Shared ReadOnly _DepreciationMonthsProperty As PropertyInfo(Of Decimal) = _
                  RegisterProperty(Of Decimal)(Function(c) c.DepreciationMonths)
    <PositiveRange(), ImportProperty("@DepreciationMonths")> _
    Public Property DepreciationMonths() As Decimal
        Get
            Return GetProperty(_DepreciationMonthsProperty)
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property

    Private Shared ReadOnly _DepreciationDaysProperty As PropertyInfo(Of Decimal) = _
        RegisterProperty(Of Decimal)(Function(c) c.DepreciationDays)
    <PositiveRange(), ImportProperty("@DepreciationDays")> _
    Public Property DepreciationDays() As Decimal
        Get
            Return GetProperty(_DepreciationDaysProperty)
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property

    Private Shared ReadOnly _DepreciationPercentageProperty As PropertyInfo(Of Decimal) = _
       RegisterProperty(Of Decimal)(Function(c) c.DepreciationPercentage)
    <PositiveRange(), ImportProperty("@DepreciationPercentage")> _
    Public Property DepreciationPercentage() As Decimal
        Get
            Return GetProperty(_DepreciationPercentageProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_DepreciationPercentageProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = _
          RegisterProperty(Of DateTime)(Function(c) c.StartDate)
    <ImportProperty("@DepreciationStartDate")> _
        Public Property StartDate() As DateTime
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(ByVal value As DateTime)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Loaded by fetch and by the rules as StartDate plus DepreciationDays. ValidDate requires that
    ''' it not fall before StartDate.
    ''' </summary>
    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = _
          RegisterProperty(Of DateTime)(Function(c) c.EndDate)
    <ImportProperty("@DepreciationEndDate")> _
      Public Property EndDate() As DateTime
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(ByVal value As DateTime)
        End Set
    End Property

    ''' <summary>
    ''' Loaded only by fetch, so it is Nothing on a newly created row. When present it bounds
    ''' StartDate from below and blocks changing the book.
    ''' </summary>
    Private Shared ReadOnly _AcquisitionDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = _
         RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.AcquisitionDate)
    Private ReadOnly Property AcquisitionDate() As Nullable(Of DateTime)
        Get
            Return GetProperty(_AcquisitionDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _DisposalDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = _
       RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.DisposalDate)
    Public Property DisposalDate() As Nullable(Of DateTime)
        Get
            Return GetProperty(_DisposalDateProperty)
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            SetProperty(_DisposalDateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _TotalUnitsProperty As PropertyInfo(Of Integer) = _
           RegisterProperty(Of Integer)(Function(c) c.TotalUnits)
    <PositiveRange(), ImportProperty("@TotalUnits")> _
    Public Property TotalUnits() As Integer
        Get
            Return GetProperty(_TotalUnitsProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TotalUnitsProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Fetch parses it from a text column and create loads NotApplicable. UpdateDepreciationMethod
    ''' forces NotApplicable for the manual, immediate write off and no depreciation methods.
    ''' </summary>
    Private Shared ReadOnly _DepreciationFrequencyProperty As _
        PropertyInfo(Of Enumerations.DepreciationFrequency) = _
               RegisterProperty(Of Enumerations.DepreciationFrequency)(Function(c) c.DepreciationFrequency)
    <ImportProperty("@DepreciationFrequencyId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(Enumerations.DepreciationFrequency)), Required()> _
    Public Property DepreciationFrequency() As Enumerations.DepreciationFrequency
        Get
            Return GetProperty(_DepreciationFrequencyProperty)
        End Get
        Set(ByVal value As Enumerations.DepreciationFrequency)
            SetProperty(_DepreciationFrequencyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Fetched flag. When true, CheckDepreciationBook blocks a change of depreciation book.
    ''' </summary>
    Private Shared ReadOnly _HasTransactionsProperty As PropertyInfo(Of Boolean) = _
               RegisterProperty(Of Boolean)(Function(c) c.HasTransactions)
    Public ReadOnly Property HasTransactions() As Boolean
        Get
            Return GetProperty(_HasTransactionsProperty)
        End Get
    End Property

    ''' <summary>
    ''' Fetched flag for the row. The book-change check does not read it and instead takes the
    ''' company-book flag from the cached details of the original book.
    ''' </summary>
    Private Shared ReadOnly _IsCompanyBookProperty As PropertyInfo(Of Boolean) = _
               RegisterProperty(Of Boolean)(Function(c) c.IsCompanyBook)
    Public ReadOnly Property IsCompanyBook() As Boolean
        Get
            Return GetProperty(_IsCompanyBookProperty)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Each read looks the current method id up in the shared detail cache again. A rule that reads
    ''' it several times therefore does several lookups, and always sees the method currently set.
    ''' </summary>
    Private ReadOnly Property DepreciationMethodDetails As DepreciationMethodDetailInfo
        Get
            Return DetailInfoCache.GetCache.GetObject(Of DepreciationMethodDetailInfo)(Me.DepreciationMethod)
        End Get
    End Property

    ''' <summary>
    ''' Cached details of the currently set book, used for its existence and active checks.
    ''' </summary>
    Private ReadOnly Property DepreciationBookDetails As DepreciationBookDetailInfo
        Get
            Return DetailInfoCache.GetCache.GetObject(Of DepreciationBookDetailInfo)(Me.DepreciationBook)
        End Get
    End Property

    ''' <summary>
    ''' Cached details of the book as fetched, used to decide whether the book may be changed.
    ''' </summary>
    Private ReadOnly Property OriginalDepreciationBookDetails As DepreciationBookDetailInfo
        Get
            Return DetailInfoCache.GetCache.GetObject(Of DepreciationBookDetailInfo)(Me.OriginalDepreciationBook)
        End Get
    End Property

    ''' <summary>
    ''' Reports the asset and book keys as not writable, so the pair stays as fetch or create loaded
    ''' it through LoadProperty. Every other property defers to the base answer.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        If propertyName.Equals(_FixedAssetProperty.Name) OrElse
           propertyName.Equals(_DepreciationBookProperty.Name) Then
            Return False
        End If

        Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
        ' Base rules are added first. Within a property CSLA runs rules in ascending priority, so
        ' the priorities below set the order in which values are derived and then checked.
        MyBase.AddBusinessRules()

        ' FA
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
          (AddressOf CheckFixedAssetDepreciationBookOnGrid, _DepreciationBookProperty, priority:=5)

        'Options
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
          (AddressOf CheckDepreciationBook, _DepreciationBookProperty, priority:=5)
        ' Existence and active check for the book. It shares priority 5 with the duplicate and
        ' book-change rules above.
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
          (AddressOf ValidDepreciationBook, _DepreciationBookProperty, priority:=5)

        'Terms and Amounts
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
            (AddressOf CheckTotalUnits, _TotalUnitsProperty, priority:=5)
        ' Priority 6 places the at-least-one-unit check after the check that units suit the
        ' method.
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
            (AddressOf ValidUnits, _TotalUnitsProperty, priority:=6)
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
          (AddressOf CheckDepreciationPercentage, _DepreciationPercentageProperty, priority:=5)
        ' Runs after the percentage check and derives days, years, months and end date from the
        ' new percentage.
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
          (AddressOf UpdateDepreciationPercentage, _DepreciationPercentageProperty, priority:=6)


        ' On a method change these three checks use priority 7, so they judge the values that
        ' UpdateDepreciationMethod loaded at priority 6.
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
          (AddressOf CheckDepreciationPercentage, _DepreciationMethodProperty, priority:=7)
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
          (AddressOf CheckNumberOfYearsMonthsDays, _DepreciationMethodProperty, priority:=7)
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
           (AddressOf CheckTotalUnits, _DepreciationMethodProperty, priority:=7)

        ' For years, the zero-term check runs first. UpdateTerm then derives days, months,
        ' percentage and end date, and ValidYears last enforces whole years for sum of year
        ' digits.
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
                     (AddressOf CheckNumberOfYearsMonthsDays, _DepreciationYearsProperty, priority:=5)
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
          (AddressOf UpdateTerm, _DepreciationYearsProperty, priority:=6)

        'Rule order is important
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
          (AddressOf ValidYears, _DepreciationYearsProperty, priority:=7)

        ' Frequency check for the custom, immediate write off and no depreciation methods.
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
          (AddressOf CheckDepreciationFrequency, _DepreciationFrequencyProperty, priority:=5)
        ' Rounding amount check, run only when that amount itself changes.
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
          (AddressOf CheckFinalDepreciationRoundingAmount, _FinalRoundingAmountProperty, priority:=5)

        'Rule order is important
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
          (AddressOf ValidDepreciationMethod, _DepreciationMethodProperty, priority:=5)
        ' Priority 6 runs it after the priority-5 existence and active check of the method.
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
          (AddressOf UpdateDepreciationMethod, _DepreciationMethodProperty, priority:=6)


        'Dates
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
                   (AddressOf ValidDate, _StartDateProperty, priority:=6)
        ' UpdateDate has priority 5 and ValidDate priority 6. EndDate is therefore recomputed from
        ' the new start before the end-not-before-start check compares the two.
        ValidationRules.AddRule(Of FixedAssetDepreciationBookImport) _
              (AddressOf UpdateDate, _StartDateProperty, priority:=5)

        ' Checking rules for the asset also reruns the book rules, so the duplicate check
        ' registered on the book sees a changed asset.
        ValidationRules.AddDependentProperty(_FixedAssetProperty, _DepreciationBookProperty)

    End Sub

#Region "Depreciation Method"

    ''' <summary>
    ''' Mod 1 on a Decimal yields its fractional part, so for sum of year digits 5 years pass and
    ''' 5.5 fail. Other method types always pass. Unlike the other rules, it runs whatever the
    ''' RuleState.
    ''' </summary>
    Private Shared Function ValidYears(ByVal target As FixedAssetDepreciationBookImport,
                                ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.DepreciationMethodDetails.DepreciationMethodType =
               Enumerations.DepreciationMethodType.SumOfYearDigits AndAlso
               Not ((target.DepreciationYears Mod 1) = 0) Then
            e.Description = "For sum of Year digits method the year must be a whole number"
            Return False
        End If

        Return True

    End Function

    Private Shared Function UpdateDepreciationPercentage(ByVal target As FixedAssetDepreciationBookImport,
                               ByVal e As Csla.Validation.RuleArgs) As Boolean

        ' Derives the term from the percentage only when RuleState is NoState. Otherwise it leaves
        ' all values untouched and passes.
        If target.RuleState <> ValidationRuleState.NoState Then Return True

        ' Update days, year and months when percentage is changed 
        Select Case target.DepreciationMethodDetails.DepreciationMethodType
            ' Days are 100 divided by the percentage, times 365, rounded by Convert.ToInt32 to the
            ' nearest integer with halves going to even. At 20% this gives 5 × 365 = 1825. At 30%
            ' it gives 3.333… × 365 = 1216.67, which becomes 1217.
            Case Enumerations.DepreciationMethodType.StraightLine, _
                    Enumerations.DepreciationMethodType.DecliningBalance
                'Not adjusting the days as setting % asset_service / 100 will result in in setting of 365 to 
                'a straight line % of 33%
                target.LoadProperty(_DepreciationDaysProperty,
                                    Convert.ToInt32(New Decimal(100).SafeDivide(target.DepreciationPercentage, Decimal.Zero) * 365))

            ' Double declining balance doubles the term for the same percentage, so 40% gives 2.5
            ' × 365 × 2 = 1825 days.
            Case Enumerations.DepreciationMethodType.DoubleDecliningBalance
                target.LoadProperty(_DepreciationDaysProperty,
                                    Convert.ToInt32(New Decimal(100).SafeDivide(target.DepreciationPercentage, Decimal.Zero) * 365 * 2))
        End Select


        ' Years come back from days, rounded to 8 places, so 1217 days give 3.33424658. For method
        ' types outside the three above, days are not touched and years and months are rederived
        ' from the days already held.
        target.LoadProperty(_DepreciationYearsProperty,
                          Math.Round(Decimal.Divide(target.DepreciationDays, 365), 8, MidpointRounding.AwayFromZero))


        ' Months are years times 12 with no further rounding, so 3.33424658 years give 40.01095896
        ' months.
        target.LoadProperty(_DepreciationMonthsProperty,
                           Decimal.Multiply(target.DepreciationYears, 12))

        ' The end date moves with the new day count.
        target.LoadProperty(_EndDateProperty,
                                target.StartDate.AddDays(Convert.ToDouble(target.DepreciationDays)))

        Return True

    End Function

    ''' <summary>
    ''' Update rule for a method change. It resets or derives the values that the new method type
    ''' allows, so the later priority-7 checks see consistent data. All values go in through
    ''' LoadProperty and start no other rules.
    ''' </summary>
    Private Shared Function UpdateDepreciationMethod(ByVal target As FixedAssetDepreciationBookImport,
                               ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> ValidationRuleState.NoState Then Return True
        Select Case target.DepreciationMethodDetails.DepreciationMethodType
            Case Enumerations.DepreciationMethodType.StraightLine, _
                    Enumerations.DepreciationMethodType.DecliningBalance, _
                    Enumerations.DepreciationMethodType.DoubleDecliningBalance

                ' Units apply only to units of production, so they are cleared for these three
                ' percentage-based methods.
                target.LoadProperty(_TotalUnitsProperty, Decimal.Zero)

                ' Reruns the rules on the years property with the PropertyHasChanged state. Those
                ' rules are the zero-term check, UpdateTerm and ValidYears.
                target.CheckRules(ValidationRuleState.PropertyHasChanged, _DepreciationYearsProperty)

            ' These two methods carry no term. Frequency becomes NotApplicable and the percentage
            ' becomes 100 for immediate write off or 0 for no depreciation. Units, years, months,
            ' days and the rounding amount are all zeroed.
            Case Enumerations.DepreciationMethodType.ImmediateWriteOff, Enumerations.DepreciationMethodType.NoDepreciation
                target.LoadProperty(Of Enumerations.DepreciationFrequency)(_DepreciationFrequencyProperty, Enumerations.DepreciationFrequency.NotApplicable)
                target.LoadProperty(Of Decimal)(_DepreciationPercentageProperty, If(target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.ImmediateWriteOff, 100, 0))
                target.LoadProperty(_TotalUnitsProperty, Decimal.Zero)

                target.LoadProperty(Of Decimal)(_DepreciationYearsProperty, Decimal.Zero)
                target.LoadProperty(Of Decimal)(_DepreciationMonthsProperty, Decimal.Zero)
                target.LoadProperty(Of Decimal)(_DepreciationDaysProperty, Decimal.Zero)
                target.LoadProperty(Of Decimal)(_FinalRoundingAmountProperty, 0)
                ' With days at 0, the end date equals the start date.
                target.LoadProperty(_EndDateProperty, target.StartDate.AddDays(Convert.ToInt32(target.DepreciationDays)))

            ' Sum of year digits keeps its term but drops percentage and units. Manual
            ' depreciation also sets frequency to NotApplicable and zeroes the rounding amount.
            Case Enumerations.DepreciationMethodType.SumOfYearDigits,
                        Enumerations.DepreciationMethodType.ManualDepreciation
                If target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.ManualDepreciation Then
                    target.LoadProperty(Of Enumerations.DepreciationFrequency)(_DepreciationFrequencyProperty, Enumerations.DepreciationFrequency.NotApplicable)
                End If

                target.LoadProperty(Of Decimal)(_DepreciationPercentageProperty, Decimal.Zero)
                target.LoadProperty(_TotalUnitsProperty, Decimal.Zero)
                If target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.ManualDepreciation Then
                    target.LoadProperty(Of Decimal)(_FinalRoundingAmountProperty, 0)
                End If

            ' Units of production keeps its units and its term; only the percentage is cleared.
            Case Enumerations.DepreciationMethodType.UnitsOfProduction

                target.LoadProperty(Of Decimal)(_DepreciationPercentageProperty, Decimal.Zero)

            ' Custom methods take the term from the number of lines in the cached method details.
            ' The count is read in the method's own period frequency, and the other two term
            ' values are derived from it.
            Case Enumerations.DepreciationMethodType.Custom
                target.LoadProperty(Of Decimal)(_DepreciationPercentageProperty, Decimal.Zero)
                target.LoadProperty(_TotalUnitsProperty, Decimal.Zero)

                ' Any other period frequency leaves years, months and days as they were.
                Select Case target.DepreciationMethodDetails.PeriodFrequency
                    Case Enumerations.DepreciationFrequency.Yearly
                        ' With a yearly frequency, 3 lines give 3 years, 36 months and 1095 days.
                        target.LoadProperty(_DepreciationYearsProperty, target.DepreciationMethodDetails.Lines.Count)
                        target.LoadProperty(Of Decimal)(_DepreciationMonthsProperty, Decimal.Multiply(target.DepreciationYears, 12))
                        target.LoadProperty(_DepreciationDaysProperty, Convert.ToInt32(target.DepreciationYears * 365))
                    ' With a monthly frequency, 18 lines give 18 months and 1.5 years. Then 1.5 ×
                    ' 365 = 547.5, which Convert.ToInt32 rounds to the even value 548 days.
                    Case Enumerations.DepreciationFrequency.Monthly
                        target.LoadProperty(_DepreciationMonthsProperty, target.DepreciationMethodDetails.Lines.Count)
                        target.LoadProperty(Of Decimal)(_DepreciationYearsProperty, Math.Round(Decimal.Divide(target.DepreciationMonths, 12), 8, MidpointRounding.AwayFromZero))
                        target.LoadProperty(_DepreciationDaysProperty, Convert.ToInt32(target.DepreciationYears * 365))
                    ' With a daily frequency, 400 lines give 400 days, 400 / 365 rounded to 8
                    ' places = 1.09589041 years, and 13.15068492 months.
                    Case Enumerations.DepreciationFrequency.Daily
                        target.LoadProperty(_DepreciationDaysProperty, target.DepreciationMethodDetails.Lines.Count)
                        target.LoadProperty(Of Decimal)(_DepreciationYearsProperty, Math.Round(Decimal.Divide(target.DepreciationDays, 365), 8, MidpointRounding.AwayFromZero))
                        target.LoadProperty(Of Decimal)(_DepreciationMonthsProperty, Decimal.Multiply(target.DepreciationYears, 12))
                End Select

                ' The end date follows the days just set, or the days already held when no
                ' frequency case matched.
                target.LoadProperty(_EndDateProperty, target.StartDate.AddDays(Convert.ToInt32(target.DepreciationDays)))

        End Select

        Return True

    End Function

    ''' <summary>
    ''' Existence and active check for the method, using the cached details for the current method
    ''' id. It can fail only when it is called for the method property itself.
    ''' </summary>
    Private Shared Function ValidDepreciationMethod(ByVal target As FixedAssetDepreciationBookImport,
                              ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> ValidationRuleState.NoState Then Return True

        If e.PropertyName.Equals(_DepreciationMethodProperty.Name) Then
            If Not target.DepreciationMethodDetails.IsValid Then
                e.Description = "Depreciation method does not exist"
                Return False
            ElseIf Not target.DepreciationMethodDetails.Active Then
                e.Description = "Depreciation method must be active"
                Return False
            End If
        End If

        Return True

    End Function

#End Region

#Region "Depreciation book"

    ''' <summary>
    ''' Same shape as the method check, applied to the currently set book id.
    ''' </summary>
    Private Shared Function ValidDepreciationBook(ByVal target As FixedAssetDepreciationBookImport,
                               ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> ValidationRuleState.NoState Then Return True

        If e.PropertyName.Equals(_DepreciationBookProperty.Name) Then
            If Not target.DepreciationBookDetails.IsValid Then
                e.Description = "Depreciation book does not exist"
                Return False
            ElseIf Not target.DepreciationBookDetails.Active Then
                e.Description = "Depreciation book must be active"
                Return False
            End If
        End If

        Return True

    End Function

#End Region

#Region "Terms and Amounts"

    ''' <summary>
    ''' Update rule that keeps years, months and days in step after one of them changes. It then
    ''' sets the percentage implied by the years and moves the end date.
    ''' </summary>
    Private Shared Function UpdateTerm(ByVal target As FixedAssetDepreciationBookImport,
                               ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> ValidationRuleState.NoState Then Return True

        ' The changed property is the source. Years give days as years × 365 rounded to an
        ' integer, and months as years × 12. For 2.5 years, 912.5 rounds to the even 912 days and
        ' months become 30.
        Select Case e.PropertyName
            Case _DepreciationYearsProperty.Name

                target.LoadProperty(_DepreciationDaysProperty, Convert.ToInt32(target.DepreciationYears * 365))
                target.LoadProperty(Of Decimal)(_DepreciationMonthsProperty, Decimal.Multiply(target.DepreciationYears, 12))

            ' Years are months / 12 rounded to 8 places, and days then follow from years. For
            ' example, 30 months give 2.5 years and 912 days.
            Case _DepreciationMonthsProperty.Name
                target.LoadProperty(Of Decimal)(_DepreciationYearsProperty, Math.Round(Decimal.Divide(target.DepreciationMonths, 12), 8, MidpointRounding.AwayFromZero))
                target.LoadProperty(_DepreciationDaysProperty, Convert.ToInt32(target.DepreciationYears * 365))

            ' Days feed years and months, so 912 days give 2.49863014 years and 29.98356168
            ' months.
            Case _DepreciationDaysProperty.Name
                target.LoadProperty(Of Decimal)(_DepreciationYearsProperty, Math.Round(Decimal.Divide(target.DepreciationDays, 365), 8, MidpointRounding.AwayFromZero))
                target.LoadProperty(Of Decimal)(_DepreciationMonthsProperty, Decimal.Multiply(target.DepreciationYears, 12))

        End Select

        ' Straight line and declining balance get 100 / years, and double declining twice that, so
        ' 4 years give 25% and 50%. Other method types keep their percentage.
        Select Case target.DepreciationMethodDetails.DepreciationMethodType
            Case Enumerations.DepreciationMethodType.StraightLine, _
                    Enumerations.DepreciationMethodType.DecliningBalance
                target.LoadProperty(Of Decimal)(_DepreciationPercentageProperty, New Decimal(100).SafeDivide(target.DepreciationYears, Decimal.Zero))

            Case Enumerations.DepreciationMethodType.DoubleDecliningBalance
                target.LoadProperty(Of Decimal)(_DepreciationPercentageProperty, (New Decimal(100).SafeDivide(target.DepreciationYears, Decimal.Zero)) * 2)
        End Select


        ' Runs for every source property, so the end date always reflects the day count left by
        ' the case above.
        target.LoadProperty(_EndDateProperty, target.StartDate.AddDays(Convert.ToDouble(target.DepreciationDays)))

        Return True

    End Function

    ''' <summary>
    ''' Check rule for the start date. When an acquisition date is known the start may not precede
    ''' it, and in every case the end date may not precede the start.
    ''' </summary>
    Private Shared Function ValidDate(ByVal target As FixedAssetDepreciationBookImport,
                                ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> ValidationRuleState.NoState Then Return True

        If e.PropertyName = _StartDateProperty.Name AndAlso target.AcquisitionDate.HasValue Then

            If target.AcquisitionDate.Value > target.StartDate Then
                e.Description = "The start date must be equal or after the acquisition date"
                Return False
            End If
        End If

        ' UpdateDate has already set EndDate to start plus days at priority 5, so this can fail
        ' only for a negative day count.
        If target.EndDate < target.StartDate Then
            e.Description = "The end date must be equal or after the start date"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Update rule for the start date. It moves EndDate so the term in days is kept: a start moved
    ''' 10 days later moves the end 10 days later.
    ''' </summary>
    Private Shared Function UpdateDate(ByVal target As FixedAssetDepreciationBookImport,
                               ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> ValidationRuleState.NoState Then Return True

        If e.PropertyName.Equals(_StartDateProperty.Name) Then

            target.LoadProperty(_EndDateProperty, target.StartDate.AddDays(Convert.ToDouble(target.DepreciationDays)))

        End If

        Return True

    End Function

    ''' <summary>
    ''' Rounding amounts above zero fail for the manual, immediate write off and no depreciation
    ''' methods. Zero and negative amounts pass here, and every other method type passes.
    ''' </summary>
    Private Shared Function CheckFinalDepreciationRoundingAmount(ByVal target As FixedAssetDepreciationBookImport,
                                  ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> ValidationRuleState.NoState Then Return True

        If target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.ManualDepreciation OrElse
           target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.ImmediateWriteOff OrElse
           target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.NoDepreciation Then

            If target.FinalRoundingAmount > 0 Then
                e.Description =
                        String.Format("{0} must be 0 if Depreciation Method is not of type Manual Depreciation, Immediate Write Off, or No Depreciation", e.PropertyName.ToFriendlyName)
                e.Severity = Csla.Validation.RuleSeverity.Error
                Return False
            End If

        End If

        Return True

    End Function

#End Region

    ''' <summary>
    ''' A change away from the fetched book fails when that original book is the company book, when
    ''' an acquisition date is known, or when the row has transactions. The message names the
    ''' company book in the first case and transactions in the other two.
    ''' </summary>
    Private Shared Function CheckDepreciationBook(ByVal target As FixedAssetDepreciationBookImport,
                                    ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> ValidationRuleState.NoState Then Return True

        ' Because the comparison is against OriginalDepreciationBook, switching back to the
        ' fetched book clears the error.
        If e.PropertyName.Equals(_DepreciationBookProperty.Name) AndAlso
           target.DepreciationBook <> target.OriginalDepreciationBook Then
            If target.OriginalDepreciationBookDetails.CompanyBook OrElse
                target.AcquisitionDate.HasValue OrElse
                target.HasTransactions Then

                If target.OriginalDepreciationBookDetails.CompanyBook Then
                    e.Description = "DepreciationBook can not be changed because it the company book."
                Else
                    e.Description = "DepreciationBook can not be changed because it has transactions."
                End If
                e.Severity = Csla.Validation.RuleSeverity.Error
                Return False
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Frequency check that reports an Error-severity failure. Other method types accept any
    ''' frequency.
    ''' </summary>
    Private Shared Function CheckDepreciationFrequency(ByVal target As FixedAssetDepreciationBookImport,
                                 ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> ValidationRuleState.NoState Then Return True
        If target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.Custom OrElse
           target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.ImmediateWriteOff OrElse
           target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.NoDepreciation Then

            ' For custom, immediate write off and no depreciation, the frequency must be
            ' NotApplicable. UpdateDepreciationMethod loads that value for the last two.
            If target.DepreciationFrequency <> Enumerations.DepreciationFrequency.NotApplicable Then
                e.Description =
                        String.Format("{0} must be set to Not Applicable if Depreciation Method is of type Custom, Immediate Write Off, or No Depreciation",
                                       e.PropertyName.ToFriendlyName)
                e.Severity = Csla.Validation.RuleSeverity.Error
                Return False
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Term check for the method and years properties; the message names whichever of the two
    ''' triggered it. Other method types accept any term here.
    ''' </summary>
    Private Shared Function CheckNumberOfYearsMonthsDays(ByVal target As FixedAssetDepreciationBookImport,
                                   ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> ValidationRuleState.NoState Then Return True

        If target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.Custom OrElse
           target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.ImmediateWriteOff OrElse
           target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.NoDepreciation Then

            ' For custom, immediate write off and no depreciation, years, months and days must all
            ' be zero. Any positive value fails.
            If target.DepreciationYears > 0 OrElse
               target.DepreciationMonths > 0 OrElse
               target.DepreciationDays > 0 Then
                e.Description =
                        String.Format("{0} can not be set if Depreciation Method is not of type Custom, Immediate Write Off, or No Depreciation",
                                      e.PropertyName.ToFriendlyName)
                e.Severity = Csla.Validation.RuleSeverity.Error
                Return False
            End If

        End If
        Return True

    End Function

    ''' <summary>
    ''' Immediate write off needs exactly 100, the three percentage-based methods accept any value,
    ''' and every other method needs a percentage of 0 or less.
    ''' </summary>
    Private Shared Function CheckDepreciationPercentage(ByVal target As FixedAssetDepreciationBookImport,
                                   ByVal e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.NoState Then Return True
        ' The exact-100 case returns early, so the next test sees immediate write off only with
        ' another value, such as 99.5.
        If target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.ImmediateWriteOff AndAlso
            target.DepreciationPercentage = 100 Then
            Return True
        End If
        If target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.ImmediateWriteOff AndAlso target.DepreciationPercentage <> 100 Then
            e.Description = "Depreciation percentage must be 100% for immediate write off."
            e.Severity = Csla.Validation.RuleSeverity.Error
            Return False
        ElseIf target.DepreciationMethodDetails.DepreciationMethodType <> Enumerations.DepreciationMethodType.StraightLine AndAlso
           target.DepreciationMethodDetails.DepreciationMethodType <> Enumerations.DepreciationMethodType.DecliningBalance AndAlso
           target.DepreciationMethodDetails.DepreciationMethodType <> Enumerations.DepreciationMethodType.DoubleDecliningBalance AndAlso
            target.DepreciationPercentage > 0 Then

            e.Description = "Depreciation percentage must be zero for this depreciation method."
            e.Severity = Csla.Validation.RuleSeverity.Error
            Return False
        End If
        Return True

    End Function


    ''' <summary>
    ''' A positive TotalUnits fails unless the method is units of production. Zero or negative units
    ''' always pass this check.
    ''' </summary>
    Private Shared Function CheckTotalUnits(ByVal target As FixedAssetDepreciationBookImport,
                               ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> ValidationRuleState.NoState Then Return True

        If target.DepreciationMethodDetails.DepreciationMethodType <> Enumerations.DepreciationMethodType.UnitsOfProduction AndAlso
            target.TotalUnits > 0 Then
            e.Description = "Total Units can not be set if Depreciation Method is not of type Units Of Production."
            e.Severity = Csla.Validation.RuleSeverity.Error
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Complements CheckTotalUnits by requiring at least 1 unit for units of production. It sets no
    ''' severity, so the failure keeps the default severity of RuleArgs.
    ''' </summary>
    Private Shared Function ValidUnits(ByVal target As FixedAssetDepreciationBookImport,
                              ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> ValidationRuleState.NoState Then Return True

        If target.TotalUnits <= 0 AndAlso
           target.DepreciationMethodDetails.DepreciationMethodType = Enumerations.DepreciationMethodType.UnitsOfProduction Then

            e.Description = "At least one unit must be assigned"
            Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Duplicate check over the sibling rows of the parent list. It is registered on the book and
    ''' reruns on asset changes through the dependent property.
    ''' </summary>
    Private Shared Function CheckFixedAssetDepreciationBookOnGrid(ByVal target As FixedAssetDepreciationBookImport,
                              ByVal e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.NoState Then Return True
        ' Rows whose asset or book key is 0 or less are not compared. Neither is a row whose
        ' parent is not a FixedAssetDepreciationBookImportList.
        If target.FixedAssetCode > 0 AndAlso target.DepreciationBook > 0 Then
            Dim listInstance = TryCast(target.Parent, FixedAssetDepreciationBookImportList)
            If listInstance IsNot Nothing Then
                e.Description = "Found duplicate FixedAsset and DepreciationBook combination."
                ' The count includes the row itself, so a single match passes. Two rows that both
                ' hold asset 12 and book 3 give a count of 2, and each fails with the description
                ' set just above, which is reported only when the rule returns False.
                Return (From obj In listInstance
                       Where obj.FixedAssetCode = target.FixedAssetCode AndAlso
                       obj.DepreciationBook = target.DepreciationBook).Count <= 1
            End If
        End If
        Return True
    End Function

    Private Function UpdatingLine() As Boolean
        Return False
    End Function

#Region "Factory"

    ''' <summary>
    ''' Asks the CSLA data portal to fetch by asset and book. The result is either the stored row
    ''' or, when none is stored, a new row carrying those keys.
    ''' </summary>
    Public Shared Function GetDepreciationBook(ByVal FixedAssetId As Integer,
                                               ByVal DepreciationBookId As Integer,
                                               ByVal AllowNew As Boolean) As FixedAssetDepreciationBookImport

        Return DataPortal.Fetch(Of FixedAssetDepreciationBookImport) _
           (New FixedAssetDepreciationBookImportcriteria(FixedAssetId, DepreciationBookId, AllowNew))

    End Function

    ''' <summary>
    ''' Reads the row for the asset and book pair from [fa].[FixedAssetDepreciationBookExport]; only
    ''' the first row read is used.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FixedAssetDepreciationBookImportcriteria)

        ' Loaded before the query so the create path below also has it.
        LoadProperty(_AllowNewProperty, criteria.AllowNew)

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' Only fixed table and column names go through String.Format; the id values are
                ' sent as parameters.
                cmd.CommandText =
                     String.Format("SELECT * 
                               FROM {0} 
                              WHERE {1} = @FixedAssetId 
                                AND {2} = @DepreciationBookId",
                                   "[fa].[FixedAssetDepreciationBookExport]",
                                   "FixedAssetId",
                                   "DepreciationBookId")

                cmd.Parameters.AddWithValue("@FixedAssetId", criteria.FixedAsset)
                cmd.Parameters.AddWithValue("@DepreciationBookId", criteria.DepreciationBook)

                Using sdr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' When no row is stored, it builds a new object for the requested keys, runs
                    ' all rules so the required and other checks report right away, and returns
                    ' before the load below.
                    If Not sdr.Read() Then
                        DataPortal_Create(criteria)
                        CheckRules()
                        Return
                    End If

                    With sdr
                        ' Values go in through LoadProperty, so no rules run for a row loaded
                        ' here.
                        LoadProperty(_IdProperty, .GetInteger("FixedAssetDepreciationBookID"))
                        LoadProperty(_FixedAssetProperty, sdr.GetInteger("FixedAssetId"))
                        ' Both book properties load from one column, so a fetched row starts with
                        ' no book change.
                        LoadProperty(_OriginalDepreciationBookProperty, sdr.GetInteger("DepreciationBookId"))
                        LoadProperty(_DepreciationBookProperty, sdr.GetInteger("DepreciationBookId"))
                        LoadProperty(_DepreciationMethodProperty, sdr.GetInteger("DepreciationMethodId"))
                        LoadProperty(_FinalRoundingAmountProperty, .GetDecimal("FinalRoundingAmount"))
                        LoadProperty(_SalvageValueProperty, .GetDecimal("SalvageValue"))
                        LoadProperty(_DepreciationYearsProperty, .GetDecimal("DepreciationYears"))
                        LoadProperty(_DepreciationMonthsProperty, .GetDecimal("DepreciationMonths"))
                        LoadProperty(_DepreciationDaysProperty, .GetDecimal("DepreciationDays"))
                        LoadProperty(_DepreciationPercentageProperty, .GetDecimal("DepreciationPercentage"))
                        LoadProperty(_StartDateProperty, .GetDateTime("DepreciationStartDate"))
                        LoadProperty(_EndDateProperty, .GetDateTime("DepreciationEndDate"))
                        LoadProperty(_AcquisitionDateProperty, .GetNullableDateTime("AcquisitionDate"))
                        LoadProperty(_DisposalDateProperty, .GetNullableDateTime("DisposalDate"))
                        LoadProperty(_TotalUnitsProperty, sdr.GetInteger("TotalUnits"))
                        ' The text is stripped of spaces and parsed by member name, so a value
                        ' such as "Not Applicable" becomes NotApplicable. Text that matches no
                        ' member makes Enum.Parse throw.
                        LoadProperty(_DepreciationFrequencyProperty, CType([Enum].Parse(GetType(Enumerations.DepreciationFrequency), sdr.GetString("DepreciationFrequency").Replace(" ", "")), Enumerations.DepreciationFrequency))
                        LoadProperty(_HasTransactionsProperty, sdr.GetBoolean("HasTransactions"))
                        LoadProperty(_IsCompanyBookProperty, sdr.GetBoolean("IsCompanyBook"))
                    End With
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Initialises a new row with a fresh Id from GetNextId, the requested keys and a NotApplicable
    ''' frequency, all loaded before the base create. MarkNew then flags the object as new.
    ''' </summary>
    Private Overloads Sub DataPortal_Create(ByVal criteria As FixedAssetDepreciationBookImportcriteria)

        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_FixedAssetProperty, criteria.FixedAsset)
        LoadProperty(_DepreciationBookProperty, criteria.DepreciationBook)
        LoadProperty(_DepreciationFrequencyProperty, Enumerations.DepreciationFrequency.NotApplicable)
        MyBase.DataPortal_Create()
        MarkNew()
    End Sub

    ''' <summary>
    ''' Serializable so the criteria can pass through the data portal. It carries AllowNew alongside
    ''' the two keys.
    ''' </summary>
    <Serializable()>
    Private Class FixedAssetDepreciationBookImportcriteria

        Public ReadOnly Property FixedAsset As Integer

        Public ReadOnly Property DepreciationBook As Integer

        Public ReadOnly Property AllowNew As Boolean

        ''' <summary>
        ''' Assigns the backing fields of the read-only auto properties, which cannot be set after
        ''' construction.
        ''' </summary>
        Public Sub New(ByVal FixedAsset As Integer, ByVal DepreciationBook As Integer, ByVal AllowNew As Boolean)
            _FixedAsset = FixedAsset
            _DepreciationBook = DepreciationBook
            _AllowNew = AllowNew
        End Sub

    End Class

#End Region

End Class
End Namespace
