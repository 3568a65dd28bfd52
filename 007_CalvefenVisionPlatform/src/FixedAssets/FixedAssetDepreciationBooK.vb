' Holds one depreciation book entry of a fixed asset as a CSLA child object: which book and method
' apply, the depreciation term as a start and end date plus years, months and days, the
' percentage, units, salvage value, final rounding amount and frequency. The term fields are kept
' in step by the Update rules: changing any one of end date, years, months, days or percentage
' rewrites the others through LoadProperty, which raises no further rules. The Valid rules and
' CanWriteProperty both key off the method type read from the lazily cached method details. The
' parent list and its root parent give the entry its position and its fixed asset id. Saving goes
' through one merge stored procedure for both insert and update, and deleting goes through its own
' procedure.
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common
Imports Csla.Validation

Namespace FixedAssets
''' <summary>
''' Each instance lives inside a FixedAssetDepreciationBookList. IsCompanyBook, CanRemove,
''' UniqueDepreciationBook and the transaction checks all reach the list and its RootParent through
''' Parent, so a detached instance gets no fixed asset id and is never treated as the company book.
''' </summary>
<Serializable()>
Public NotInheritable Class FixedAssetDepreciationBook
    Inherits CalvefenGeneralBusinessBase(Of FixedAssetDepreciationBook)
    Implements ICloneAsNew


#Region " Properties "
    ''' <summary>
    ''' Id has no setter. It is loaded from GetNextId on create and clone, from the reader on fetch,
    ''' and from the merge procedure's output parameter after a save.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Int32
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _DepreciationBookProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.DepreciationBook)
    <Required()>
    Public Property DepreciationBook() As Int32
      Get
        Return GetProperty(_DepreciationBookProperty)
      End Get
      Set(value As Int32)
        SetProperty(_DepreciationBookProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _DepreciationMethodProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.DepreciationMethod)
    <Required()>
    Public Property DepreciationMethod() As Int32
      Get
        Return GetProperty(_DepreciationMethodProperty)
      End Get
      Set(value As Int32)
        SetProperty(_DepreciationMethodProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' AcquisitionDate and DisposalDate are read-only here and only come from the database row. A
    ''' disposal date makes every property read-only through CanWriteProperty, and an acquisition
    ''' date sets a lower bound on StartDate in ValidDate.
    ''' </summary>
    Private Shared ReadOnly _AcquisitionDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.AcquisitionDate)
    Public ReadOnly Property AcquisitionDate() As Nullable(Of DateTime)
      Get
        Return GetProperty(_AcquisitionDateProperty)
      End Get
    End Property

    Private Shared ReadOnly _DisposalDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.DisposalDate)
    Public ReadOnly Property DisposalDate() As Nullable(Of DateTime)
      Get
        Return GetProperty(_DisposalDateProperty)
      End Get
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
    Public Property StartDate() As DateTime
      Get
        Return GetProperty(_StartDateProperty)
      End Get
      Set(value As DateTime)
        SetProperty(_StartDateProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
    Public Property EndDate() As DateTime
      Get
        Return GetProperty(_EndDateProperty)
      End Get
      Set(value As DateTime)
        SetProperty(_EndDateProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _NumberOfYearsProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.NumberOfYears)
    <PositiveRange()>
    Public Property NumberOfYears() As Decimal
      Get
        Return GetProperty(_NumberOfYearsProperty)
      End Get
      Set(value As Decimal)
        SetProperty(_NumberOfYearsProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _NumberOfMonthsProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.NumberOfMonths)
    <PositiveRange()>
    Public Property NumberOfMonths() As Decimal
      Get
        Return GetProperty(_NumberOfMonthsProperty)
      End Get
      Set(value As Decimal)
        SetProperty(_NumberOfMonthsProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _NumberOfDaysProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.NumberOfDays)
    <PositiveRange()>
    Public Property NumberOfDays() As Int32
      Get
        Return GetProperty(_NumberOfDaysProperty)
      End Get
      Set(value As Int32)
        SetProperty(_NumberOfDaysProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _DepreciationPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DepreciationPercentage)
    <PositiveRange()>
    Public Property DepreciationPercentage() As Decimal
      Get
        Return GetProperty(_DepreciationPercentageProperty)
      End Get
      Set(value As Decimal)
        SetProperty(_DepreciationPercentageProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _TotalUnitsProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.TotalUnits)
    <PositiveRange()>
    Public Property TotalUnits() As Int32
      Get
        Return GetProperty(_TotalUnitsProperty)
      End Get
      Set(value As Int32)
        SetProperty(_TotalUnitsProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _SalvageValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SalvageValue)
    <PositiveRange()>
    Public Property SalvageValue() As Decimal
      Get
        Return GetProperty(_SalvageValueProperty)
      End Get
      Set(value As Decimal)
        ' Rounds to the decimal count of the user's default currency before storing. For example,
        ' with 2 decimals, 10.125 is stored as 10.13 because midpoints round away from zero.
        SetProperty(_SalvageValueProperty, Decimal.Round(value, UserDefaultManager.GetManager().CM.Currency.Decimals, MidpointRounding.AwayFromZero))
      End Set
    End Property

    Private Shared ReadOnly _FinalDepreciationRoundingAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.FinalDepreciationRoundingAmount)
    <PositiveRange()>
    Public Property FinalDepreciationRoundingAmount() As Decimal
      Get
        Return GetProperty(_FinalDepreciationRoundingAmountProperty)
      End Get
      Set(value As Decimal)
        ' Uses the same currency rounding as SalvageValue, so a typed amount never carries more
        ' decimals than the currency allows.
        SetProperty(_FinalDepreciationRoundingAmountProperty, Decimal.Round(value, UserDefaultManager.GetManager().CM.Currency.Decimals, MidpointRounding.AwayFromZero))
      End Set
    End Property

    Private Shared ReadOnly _FrequencyProperty As PropertyInfo(Of DepreciationFrequency) = RegisterProperty(Of DepreciationFrequency)(Function(c) c.Frequency)
    Public Property Frequency() As DepreciationFrequency
      Get
        Return GetProperty(_FrequencyProperty)
      End Get
      Set(value As DepreciationFrequency)
        SetProperty(_FrequencyProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _DepreciationBookDetails As PropertyInfo(Of DepreciationBookDetailInfo) = RegisterProperty(Of DepreciationBookDetailInfo)(Function(c) c.DepreciationBookDetails)
    Private ReadOnly Property DepreciationBookDetails As DepreciationBookDetailInfo
      Get
        ' The cached details are reloaded whenever their Id no longer matches DepreciationBook.
        ' After the user picks another book, the next read fetches the new book's details instead
        ' of returning stale ones.
        If Not FieldManager.FieldExists(_DepreciationBookDetails) OrElse ReadProperty(_DepreciationBookDetails).Id <> Me.DepreciationBook Then
          LoadProperty(_DepreciationBookDetails, DepreciationBookDetailInfo.GetObject(Me.DepreciationBook))
        End If
        Return GetProperty(_DepreciationBookDetails)
      End Get
    End Property

    Private Shared ReadOnly _DepreciationMethodDetails As PropertyInfo(Of DepreciationMethodDetailInfo) = RegisterProperty(Of DepreciationMethodDetailInfo)(Function(c) c.DepreciationMethodDetails)
    Private ReadOnly Property DepreciationMethodDetails As DepreciationMethodDetailInfo
      Get
        ' Uses the same cache-and-compare scheme for the method. Every method-type decision in
        ' this class goes through this getter, so changing DepreciationMethod takes effect on the
        ' next access.
        If Not FieldManager.FieldExists(_DepreciationMethodDetails) OrElse ReadProperty(_DepreciationMethodDetails).Id <> Me.DepreciationMethod Then
          LoadProperty(_DepreciationMethodDetails, DepreciationMethodDetailInfo.GetObject(Me.DepreciationMethod))
        End If
        Return GetProperty(_DepreciationMethodDetails)
      End Get
    End Property

    Public ReadOnly Property IsCompanyBook As Boolean
      Get
        ' Evaluates to Nothing when the parent is not a FixedAssetDepreciationBookList.
        ' GetValueOrDefault then turns that into -1, which can never equal 0.
        Dim ndx As Int32? = TryCast(Me.Parent, FixedAssetDepreciationBookList)?.IndexOf(Me)

        ' An entry is the company book only when it sits first in the list and its book is flagged
        ' CompanyBook. The same book at any other position does not count.
        Return ndx.GetValueOrDefault(-1) = 0 AndAlso Me.DepreciationBookDetails.CompanyBook
      End Get
    End Property

    Public ReadOnly Property CanRemove As Boolean
      Get
        ' A saved company book can never be removed.
        If Not Me.IsNew AndAlso IsCompanyBook Then Return False
        ' A new entry that is not the company book has no posted records yet, so no query is
        ' needed.
        If Me.IsNew AndAlso Not IsCompanyBook Then Return True

        ' This query is reached for a new company book or a saved non-company book. It looks for
        ' any posted fixed-asset transaction for this asset and book, and removal is allowed only
        ' if none is found.
        Dim query As String = String.Format("SELECT TOP 1 NULL 
                                                  FROM {0} 
                                                  WHERE {1} = @FixedAssetId 
                                                    AND {2} = @DepreciationBookId", "[trn].[PostFA]", "FixedAssetId", "DepreciationBookId")

        Dim params As New Dictionary(Of [String], [Object])()
        params.Add("@DepreciationBookId", Me.DepreciationBook)
        ' The fixed asset id comes from the list's root parent. It is Nothing when the entry has
        ' no such parent.
        params.Add("@FixedAssetId", TryCast(Me.Parent, FixedAssetDepreciationBookList)?.RootParent?.Id)

        Return Not ScalarCommand.RecordExists(query, params)

      End Get
    End Property
#End Region

#Region " Factory Methods "


    ''' <summary>
    ''' Turns a copied entry into a new unsaved one. It assigns a fresh Id and clears the
    ''' acquisition and disposal dates, so the copy is editable again. It then restarts the term
    ''' today while keeping the current day count. For example, NumberOfDays 365 gives an end date
    ''' 365 days from today.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
      Me.MarkNew()
      Me.LoadProperty(_IdProperty, GetNextId())
      Me.LoadProperty(_AcquisitionDateProperty, Nothing)
      Me.LoadProperty(_DisposalDateProperty, Nothing)

      Me.LoadProperty(_StartDateProperty, DateTime.Today)
      Me.LoadProperty(_EndDateProperty, StartDate.AddDays(NumberOfDays))
    End Sub

    ''' <summary>
    ''' Decides editability per property from the current method type. A disposed entry is fully
    ''' read-only, whatever the method.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

      If Me.DisposalDate IsNot Nothing Then Return False

      Select Case propertyName

        Case _TotalUnitsProperty.Name
          ' Total units matter only for units-of-production depreciation.
          Return Me.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.UnitsOfProduction

        Case _DepreciationPercentageProperty.Name
          ' The percentage is editable only for the three methods whose term is derived from it in
          ' UpdateTerm and UpdateDepreciationPercentage.
          Return Me.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.StraightLine OrElse
                 Me.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.DecliningBalance OrElse Me.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.DoubleDecliningBalance

        Case _NumberOfMonthsProperty.Name, _NumberOfDaysProperty.Name, _EndDateProperty.Name
          ' Months, days and end date are locked for sum-of-year-digits, immediate write-off and
          ' no depreciation. Years uses the identical test below.
          Return If(Me.DepreciationMethodDetails.DepreciationMethodType <> DepreciationMethodType.SumOfYearDigits AndAlso Me.DepreciationMethodDetails.DepreciationMethodType <> DepreciationMethodType.ImmediateWriteOff AndAlso Me.DepreciationMethodDetails.DepreciationMethodType <> DepreciationMethodType.NoDepreciation, True, False)

        Case _NumberOfYearsProperty.Name
          Return If(Me.DepreciationMethodDetails.DepreciationMethodType <> DepreciationMethodType.SumOfYearDigits AndAlso Me.DepreciationMethodDetails.DepreciationMethodType <> DepreciationMethodType.ImmediateWriteOff AndAlso Me.DepreciationMethodDetails.DepreciationMethodType <> DepreciationMethodType.NoDepreciation, True, False)

        Case _FrequencyProperty.Name
          ' Frequency is locked for the methods to which UpdateDepreciationMethod assigns
          ' NotApplicable, except sum-of-year-digits, which keeps its frequency.
          Return Me.DepreciationMethodDetails.DepreciationMethodType <> DepreciationMethodType.ImmediateWriteOff AndAlso Me.DepreciationMethodDetails.DepreciationMethodType <> DepreciationMethodType.ManualDepreciation AndAlso Me.DepreciationMethodDetails.DepreciationMethodType <> DepreciationMethodType.NoDepreciation

        Case _DepreciationBookProperty.Name
          ' The book itself can be changed only on a non-company entry that has an acquisition
          ' date. Even then it is locked as soon as transaction records exist for this asset and
          ' book.
          Return If(Not Me.IsCompanyBook AndAlso Not Me.AcquisitionDate Is Nothing, Not FixedAssetDepreciationBookDetailInfo.HasTransactionRecords((TryCast(Me.Parent, FixedAssetDepreciationBookList)?.RootParent?.Id).GetValueOrDefault(), Me.DepreciationBook), False)

        Case _FinalDepreciationRoundingAmountProperty.Name
          ' The final rounding amount is locked for exactly the methods whose update rule resets
          ' it to zero.
          Return Me.DepreciationMethodDetails.DepreciationMethodType <> DepreciationMethodType.ManualDepreciation AndAlso Me.DepreciationMethodDetails.DepreciationMethodType <> DepreciationMethodType.ImmediateWriteOff AndAlso Me.DepreciationMethodDetails.DepreciationMethodType <> DepreciationMethodType.NoDepreciation

        Case Else
          Return MyBase.CanWriteProperty(propertyName)
      End Select
    End Function

    ''' <summary>
    ''' The third AddRule argument is the CSLA rule priority. Lower priorities run first, and once a
    ''' rule for a property breaks, CSLA skips that property's rules of higher priority. The pairs
    ''' below rely on this ordering.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf ValidDepreciationBook, _DepreciationBookProperty)
      ' Priority 1 makes the duplicate check run only after the book has been confirmed to exist
      ' and be active.
      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf UniqueDepreciationBook, _DepreciationBookProperty, 1)

      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf ValidDepreciationMethod, _DepreciationMethodProperty)
      ' The method is recalculated only after ValidDepreciationMethod has passed, so the term is
      ' never rebuilt from a missing or inactive method.
      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf UpdateDepreciationMethod, _DepreciationMethodProperty, 1)

      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf ValidDate, _StartDateProperty, 1)
      ' UpdateDate runs at priority 0 before ValidDate. For a new start date, the end date is
      ' moved first and the acquisition and period checks run afterwards. For a new end date, the
      ' day count is recomputed before the end date is checked against the start.
      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf UpdateDate, _StartDateProperty, 0)

      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf ValidDate, _EndDateProperty, 1)
      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf UpdateDate, _EndDateProperty, 0)

      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf ValidUnits, _TotalUnitsProperty, 0)

      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf ValidYears, _NumberOfYearsProperty)
      ' Years, months and days share one recalculation rule. The changed property's name picks
      ' which of the three drives the other two.
      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf UpdateTerm, _NumberOfYearsProperty)
      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf UpdateTerm, _NumberOfMonthsProperty)
      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf UpdateTerm, _NumberOfDaysProperty)

      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf ValidDepreciationPercentage, _DepreciationPercentageProperty, 0)
      ' ValidDepreciationPercentage rejects a percentage of zero or below for the same three
      ' methods whose branches in UpdateDepreciationPercentage divide by it. With the priority
      ' ordering, that division is not reached with zero.
      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf UpdateDepreciationPercentage, _DepreciationPercentageProperty, 1)

      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf ValidFrequency, _FrequencyProperty)
      ValidationRules.AddRule(Of FixedAssetDepreciationBook)(AddressOf ValidSalvageValue, _SalvageValueProperty)

      ' ValidDate's yearly-period check reads Frequency, so changing the frequency reruns the
      ' start date rules.
      ValidationRules.AddDependentProperty(_FrequencyProperty, _StartDateProperty)
    End Sub

    Private Shared Function ValidSalvageValue(target As FixedAssetDepreciationBook, e As RuleArgs) As Boolean
      Dim id As Int32? = TryCast(target.Parent, FixedAssetDepreciationBookList)?.RootParent?.Id
      ' The net value limit only applies once transactions have been posted for this asset and
      ' book. Before that, any non-negative salvage value passes.
      If FixedAssetDepreciationBookDetailInfo.HasTransactionRecords(id.GetValueOrDefault(), target.DepreciationBook) Then
        If target.SalvageValue > FixedAssetDepreciationBookDetailInfo.AssetNetValue(target.DepreciationBook, id.GetValueOrDefault()) Then
          e.Description = "Salvage value cannot be greater than the net asset value"

          Return False
        End If
      End If

      Return True
    End Function

    Private Shared Function ValidYears(target As FixedAssetDepreciationBook, e As RuleArgs) As Boolean
      If target.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.SumOfYearDigits Then
        ' Decimal Mod 1 leaves the fractional part. For example, 2.5 gives 0.5 and fails, while 3
        ' gives 0 and passes.
        If target.NumberOfYears Mod 1 <> 0 Then
          e.Description = "For sum of Year digits method the year must be a whole number"

          Return False
        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' One rule serves both dates. The property name in the rule arguments picks the start-date
    ''' checks or the end-date check.
    ''' </summary>
    Private Shared Function ValidDate(target As FixedAssetDepreciationBook, e As RuleArgs) As Boolean

      If e.PropertyName = _StartDateProperty.Name Then
        ' Nothing is checked against the start date when no acquisition date is set.
        If target.AcquisitionDate IsNot Nothing AndAlso target.AcquisitionDate > target.StartDate Then
          e.Description = "The start date must be equal or after the acquisition date"

          Return False
        End If

        If target.Frequency = DepreciationFrequency.Yearly Then
          ' A yearly schedule needs the start date to fall inside at least one general-ledger
          ' period row, counting both boundary dates as inside.
          If Not ScalarCommand.RecordExists(String.Format("SELECT NULL 
                                                                                                        FROM {0} 
                                                                                                        WHERE {1} <= @StartDate 
                                                                                                            AND {2} >= @StartDate", "[gl].[Period]", "StartDate", "EndDate"), "@StartDate", target.StartDate) Then
            e.Description = "When using yearly frequency the start date must be within a valid period"

            Return False
          End If
        End If
      Else
        If target.EndDate < target.StartDate Then
          e.Description = "The end date must be equal or after the start date"

          Return False
        End If
      End If

      Return True
    End Function

    Private Shared Function ValidUnits(target As FixedAssetDepreciationBook, e As RuleArgs) As Boolean

      ' A count of zero or below is an error only for units of production. The other methods are
      ' reset to zero by UpdateDepreciationMethod.
      If target.TotalUnits <= 0 Then
        If target.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.UnitsOfProduction Then
          e.Description = "At least one unit must be assigned"

          Return False
        End If
      End If

      Return True
    End Function

    Private Shared Function UpdateDate(target As FixedAssetDepreciationBook, e As RuleArgs) As Boolean
      ' Each Update rule returns without changes unless RuleState is None. The CheckRules calls
      ' made from inside these rules pass another state, so they do not rerun the recalculations.
      If target.RuleState <> ValidationRuleState.None Then Return True

      If e.PropertyName.Equals(_StartDateProperty.Name) Then
        ' A new start date shifts the end date and keeps the term length unchanged.
        target.LoadProperty(_EndDateProperty, target.StartDate.AddDays(target.NumberOfDays))
      ElseIf e.PropertyName.Equals(_EndDateProperty.Name) Then
        ' A new end date becomes the new day count, and years, months and percentage are derived
        ' from it. For example, 730 days gives 2.0000 years and 24 months. That sets a
        ' straight-line or declining-balance percentage of 100 divided by 2, which is 50, and a
        ' double-declining percentage of 100.
        target.LoadProperty(_NumberOfDaysProperty, (target.EndDate - target.StartDate).TotalDays)
        ' Years are always rounded to four decimals on a 365-day year. For example, 100 days gives
        ' 0.2740 years.
        target.LoadProperty(_NumberOfYearsProperty, Math.Round(CDec(target.NumberOfDays) / CDec(365), 4, MidpointRounding.AwayFromZero))
        target.LoadProperty(_NumberOfMonthsProperty, target.NumberOfYears * 12)
        Select Case target.DepreciationMethodDetails.DepreciationMethodType
          Case DepreciationMethodType.StraightLine, DepreciationMethodType.DecliningBalance
            target.LoadProperty(_DepreciationPercentageProperty, 100D.SafeDivide(target.NumberOfYears))
          Case DepreciationMethodType.DoubleDecliningBalance
            target.LoadProperty(_DepreciationPercentageProperty, (100D.SafeDivide(target.NumberOfYears)) * 2)
        End Select
      End If

      Return True
    End Function

    ''' <summary>
    ''' Recomputes the other two term fields from whichever of years, months or days changed. If the
    ''' day count no longer matches the current percentage, it recomputes the percentage. Then it
    ''' moves the end date and revalidates.
    ''' </summary>
    Private Shared Function UpdateTerm(target As FixedAssetDepreciationBook, e As RuleArgs) As Boolean
      If target.RuleState <> ValidationRuleState.None Then Return True

      Select Case e.PropertyName
        Case _NumberOfYearsProperty.Name
          ' CInt rounds half to even. For example, 2.5 years gives 912.5 days, which is stored as
          ' 912. 18 months gives 1.5 years, and 547.5 days becomes 548.
          target.LoadProperty(_NumberOfDaysProperty, CInt(target.NumberOfYears * 365))
          target.LoadProperty(_NumberOfMonthsProperty, target.NumberOfYears * 12)
        Case _NumberOfMonthsProperty.Name
          target.LoadProperty(_NumberOfYearsProperty, Math.Round(target.NumberOfMonths / 12, 4, MidpointRounding.AwayFromZero))
          target.LoadProperty(_NumberOfDaysProperty, CInt(target.NumberOfYears * 365))
        Case _NumberOfDaysProperty.Name
          target.LoadProperty(_NumberOfYearsProperty, Math.Round(CDec(target.NumberOfDays) / CDec(365), 4, MidpointRounding.AwayFromZero))
          target.LoadProperty(_NumberOfMonthsProperty, target.NumberOfYears * 12)
      End Select

      ' The -1 marks methods without a percentage-based term. For those methods the comparison
      ' below is true but the inner Select changes nothing.
      Dim calculatedDays As Int32 = -1
      Select Case target.DepreciationMethodDetails.DepreciationMethodType
        Case DepreciationMethodType.StraightLine, DepreciationMethodType.DecliningBalance
          ' Days implied by the current percentage. For example, straight-line at 20 percent gives
          ' 100 / 20 × 365, which is 1825 days. Double-declining at 40 percent gives 2.5 × 365 ×
          ' 2, which is also 1825 days.
          calculatedDays = CInt((100D.SafeDivide(target.DepreciationPercentage)) * 365)
        Case DepreciationMethodType.DoubleDecliningBalance
          calculatedDays = CInt(((100D.SafeDivide(target.DepreciationPercentage)) * 365) * 2)

      End Select

      ' The percentage is rewritten only when the new term disagrees with it. A term that already
      ' matches keeps the percentage the user typed.
      If target.NumberOfDays <> calculatedDays Then
        Select Case target.DepreciationMethodDetails.DepreciationMethodType
          Case DepreciationMethodType.StraightLine, DepreciationMethodType.DecliningBalance
            target.LoadProperty(_DepreciationPercentageProperty, (100D.SafeDivide(target.NumberOfYears)))
          Case DepreciationMethodType.DoubleDecliningBalance
            target.LoadProperty(_DepreciationPercentageProperty, (100D.SafeDivide(target.NumberOfYears)) * 2)
        End Select
      End If
      ' The end date always follows start date plus days, so the dates stay consistent with the
      ' term just computed.
      target.LoadProperty(_EndDateProperty, target.StartDate.AddDays(target.NumberOfDays))
      ' Revalidates the whole object after the silent LoadProperty writes, so rules on the fields
      ' changed here report their state.
      target.CheckRules(ValidationRuleState.OnFetch)
      Return True
    End Function

    Private Shared Function ValidDepreciationPercentage(target As FixedAssetDepreciationBook, e As RuleArgs) As Boolean
      If target.DepreciationPercentage <= 0 Then
        If target.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.DecliningBalance OrElse target.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.DoubleDecliningBalance OrElse target.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.StraightLine Then
          e.Description = "Depreciation Percentage must be greater than zero"

          Return False
        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' Works from the percentage back to the term, the inverse of UpdateTerm. For example,
    ''' straight-line at 25 percent gives 1460 days, 4 years, 48 months, and an end date 1460 days
    ''' after the start.
    ''' </summary>
    Private Shared Function UpdateDepreciationPercentage(target As FixedAssetDepreciationBook, e As RuleArgs) As Boolean
      If target.RuleState <> ValidationRuleState.None Then Return True

      Select Case target.DepreciationMethodDetails.DepreciationMethodType
        Case DepreciationMethodType.StraightLine, DepreciationMethodType.DecliningBalance
          target.LoadProperty(_NumberOfDaysProperty, CInt((100D / target.DepreciationPercentage) * 365))
        Case DepreciationMethodType.DoubleDecliningBalance
          target.LoadProperty(_NumberOfDaysProperty, CInt(((100D / target.DepreciationPercentage) * 365) * 2))
      End Select

      ' For methods outside the Select above, the existing day count is kept and only years,
      ' months and end date are re-derived from it.
      target.LoadProperty(_NumberOfYearsProperty, Math.Round(CDec(target.NumberOfDays) / CDec(365), 4, MidpointRounding.AwayFromZero))
      target.LoadProperty(_NumberOfMonthsProperty, target.NumberOfYears * 12)
      target.LoadProperty(_EndDateProperty, target.StartDate.AddDays(target.NumberOfDays))
      Return True
    End Function

    Private Shared Function ValidFrequency(target As FixedAssetDepreciationBook, e As RuleArgs) As Boolean

      If target.Frequency = DepreciationFrequency.NotApplicable Then
        e.Description = "Frequency cannot be 'Not Applicable'"

        ' The description is set in all cases, but the rule passes for immediate write-off, manual
        ' and no depreciation. For those three methods NotApplicable is the expected frequency,
        ' and the message shows only when the result is False.
        Return (target.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.ImmediateWriteOff OrElse target.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.ManualDepreciation OrElse target.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.NoDepreciation)
      End If

      Return True
    End Function

    Private Shared Function ValidDepreciationBook(target As FixedAssetDepreciationBook, e As RuleArgs) As Boolean
      If e.PropertyName.Equals(_DepreciationBookProperty.Name) Then
        ' Reading DepreciationBookDetails here may fetch the details for the newly chosen book
        ' through the cache check in its getter.
        If Not target.DepreciationBookDetails.IsValid Then
          e.Description = "Depreciation book does not exist"
          Return False
        End If

        If Not target.DepreciationBookDetails.Active Then
          e.Description = "Depreciation book must be active"
          Return False
        End If
      End If

      Return True
    End Function

    Private Shared Function UniqueDepreciationBook(target As FixedAssetDepreciationBook, e As RuleArgs) As Boolean
      Dim list As FixedAssetDepreciationBookList = TryCast(target.Parent, FixedAssetDepreciationBookList)

      If list IsNot Nothing Then
        ' Another entry in the same list with the same book but a different Id counts as a
        ' duplicate. Comparing by Id keeps the entry from matching itself.
        If (From p In list Where p.DepreciationBook = target.DepreciationBook AndAlso Not p.Id = target.Id).FirstOrDefault IsNot Nothing Then
          e.Description = "Duplicate depreciation book is not allowed"

          Return False
        End If
      End If

      Return True
    End Function

    Private Shared Function ValidDepreciationMethod(target As FixedAssetDepreciationBook, e As RuleArgs) As Boolean
      If e.PropertyName.Equals(_DepreciationMethodProperty.Name) Then
        If Not target.DepreciationMethodDetails.IsValid Then
          e.Description = "Depreciation method does not exist"
          Return False
        End If

        If Not target.DepreciationMethodDetails.Active Then
          e.Description = "Depreciation method must be active"
          Return False
        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' Resets the fields that do not apply to the newly chosen method and rebuilds the term where
    ''' the method dictates it. It then revalidates the whole object.
    ''' </summary>
    Private Shared Function UpdateDepreciationMethod(target As FixedAssetDepreciationBook, e As RuleArgs) As Boolean
      If target.RuleState <> ValidationRuleState.None Then Return True
      Select Case target.DepreciationMethodDetails.DepreciationMethodType
        Case DepreciationMethodType.StraightLine, DepreciationMethodType.DecliningBalance, DepreciationMethodType.DoubleDecliningBalance
          ' For percentage-based methods, units are cleared. The years rules are then rerun as if
          ' years had just changed, so days, months, percentage and end date are rebuilt from the
          ' current years value.
          target.LoadProperty(_TotalUnitsProperty, 0D)
          target.CheckRules(ValidationRuleState.PropertyHasChanged, _NumberOfYearsProperty)
        Case DepreciationMethodType.ImmediateWriteOff, DepreciationMethodType.NoDepreciation
          target.LoadProperty(_FrequencyProperty, DepreciationFrequency.NotApplicable)
          ' Immediate write-off depreciates the whole value at once, so it is set to 100 percent.
          ' No depreciation gets 0 percent. Both get a zero-length term, with the end date equal
          ' to the start.
          target.LoadProperty(_DepreciationPercentageProperty, If(target.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.ImmediateWriteOff, 100, 0D))
          target.LoadProperty(_TotalUnitsProperty, 0D)
          target.LoadProperty(_NumberOfYearsProperty, 0D)
          target.LoadProperty(_NumberOfMonthsProperty, 0D)
          target.LoadProperty(_NumberOfDaysProperty, 0D)
          target.LoadProperty(_FinalDepreciationRoundingAmountProperty, 0D)
          target.LoadProperty(_EndDateProperty, target.StartDate.AddDays(target.NumberOfDays))
        ' Sum-of-year-digits keeps its frequency and rounding amount. Manual depreciation loses
        ' both.
        Case DepreciationMethodType.ManualDepreciation, DepreciationMethodType.SumOfYearDigits
          If target.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.ManualDepreciation Then
            target.LoadProperty(_FrequencyProperty, DepreciationFrequency.NotApplicable)
          End If

          target.LoadProperty(_DepreciationPercentageProperty, 0D)
          target.LoadProperty(_TotalUnitsProperty, 0D)
          If target.DepreciationMethodDetails.DepreciationMethodType = DepreciationMethodType.ManualDepreciation Then
            target.LoadProperty(_FinalDepreciationRoundingAmountProperty, 0D)
          End If
        Case DepreciationMethodType.UnitsOfProduction
          target.LoadProperty(_DepreciationPercentageProperty, 0D)
        ' A custom method's term comes from the number of lines in its definition, read as periods
        ' of the method's own frequency.
        Case DepreciationMethodType.Custom
          target.LoadProperty(_DepreciationPercentageProperty, 0D)
          target.LoadProperty(_TotalUnitsProperty, 0D)
          Select Case target.DepreciationMethodDetails.PeriodFrequency
            Case DepreciationFrequency.Yearly
              ' For example, 3 yearly lines give 3 years, 36 months and 1095 days.
              target.LoadProperty(_NumberOfYearsProperty, target.DepreciationMethodDetails.Lines.Count)
              target.LoadProperty(_NumberOfMonthsProperty, target.NumberOfYears * 12)
              target.LoadProperty(_NumberOfDaysProperty, target.NumberOfYears * 365)
            Case DepreciationFrequency.Monthly
              target.LoadProperty(_NumberOfMonthsProperty, target.DepreciationMethodDetails.Lines.Count)
              ' For example, 18 monthly lines give 1.5 years. 547.5 days then rounds half to even
              ' to 548.
              target.LoadProperty(_NumberOfYearsProperty, Math.Round(target.NumberOfMonths / CDec(12), 4, MidpointRounding.AwayFromZero))
              target.LoadProperty(_NumberOfDaysProperty, CInt(target.NumberOfYears * 365))
            Case DepreciationFrequency.Daily
              target.LoadProperty(_NumberOfDaysProperty, target.DepreciationMethodDetails.Lines.Count)
              target.LoadProperty(_NumberOfYearsProperty, Math.Round(CDec(target.NumberOfDays) / CDec(365), 4, MidpointRounding.AwayFromZero))
              target.LoadProperty(_NumberOfMonthsProperty, target.NumberOfYears * 12)
          End Select


          target.LoadProperty(_EndDateProperty, target.StartDate.AddDays(target.NumberOfDays))

      End Select

      ' Revalidates after the silent resets, so rules on the changed fields report against the new
      ' method.
      target.CheckRules(ValidationRuleState.OnFetch)
      Return True
    End Function
#End Region

#Region " Constructors "

    ''' <summary>
    ''' Instances come only from the shared factory methods through the data portal.
    ''' </summary>
    Private Sub New()
      ' require use of factory methods
      Me.DisableIEditableObject = True
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Builds a saved entry from the current row of the reader through Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As FixedAssetDepreciationBook
      Return DataPortal.FetchChild(Of FixedAssetDepreciationBook)(dr)
    End Function

    Friend Shared Function GetObject() As FixedAssetDepreciationBook
      ' The False and True arguments reach Child_Create and decide whether the new entry is preset
      ' to the company book.
      Return DataPortal.CreateChild(Of FixedAssetDepreciationBook)(False)
    End Function

    Friend Shared Function NewCompanyBook() As FixedAssetDepreciationBook
      Return DataPortal.CreateChild(Of FixedAssetDepreciationBook)(True)
    End Function

    ''' <summary>
    ''' New entries get a fresh Id and a zero-length term starting today. The company book flag
    ''' preloads the company's book id.
    ''' </summary>
    Private Sub Child_Create(IsCompanyBook As Boolean)
      Me.LoadProperty(_IdProperty, GetNextId())
      Me.LoadProperty(_StartDateProperty, DateTime.Today)
      Me.LoadProperty(_EndDateProperty, DateTime.Today)

      If IsCompanyBook Then
        Me.LoadProperty(_DepreciationBookProperty, DepreciationBookDetailInfo.GetCompanyBookId())
      End If


      ' The base Child_Create runs last, after the defaults above are loaded.
      MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Column names must match the result set that feeds the reader. Each value is loaded without
    ''' raising rules or change tracking.
    ''' </summary>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
      With edr
        Me.LoadProperty(_IdProperty, .GetInteger("FixedAssetDepreciationBookId"))
        Me.LoadProperty(_DepreciationBookProperty, .GetInteger("DepreciationBookId"))
        Me.LoadProperty(_DepreciationMethodProperty, .GetInteger("DepreciationMethodId"))
        Me.LoadProperty(_AcquisitionDateProperty, .GetNullableDateTime("AcquisitionDate"))
        Me.LoadProperty(_DisposalDateProperty, .GetNullableDateTime("DisposalDate"))
        Me.LoadProperty(_StartDateProperty, .GetDateTime("DepreciationStartDate"))
        Me.LoadProperty(_EndDateProperty, .GetDateTime("DepreciationEndDate"))
        Me.LoadProperty(_NumberOfYearsProperty, .GetDecimal("DepreciationYears"))
        Me.LoadProperty(_NumberOfMonthsProperty, .GetDecimal("DepreciationMonths"))
        Me.LoadProperty(_NumberOfDaysProperty, .GetDecimal("DepreciationDays"))
        Me.LoadProperty(_DepreciationPercentageProperty, .GetDecimal("DepreciationPercentage"))
        Me.LoadProperty(_TotalUnitsProperty, .GetInteger("TotalUnits"))
        Me.LoadProperty(_SalvageValueProperty, .GetDecimal("SalvageValue"))
        Me.LoadProperty(_FinalDepreciationRoundingAmountProperty, .GetDecimal("FinalRoundingAmount"))
        Me.LoadProperty(_FrequencyProperty, .GetEnum(Of DepreciationFrequency)("DepreciationFrequencyId"))
      End With
    End Sub

    ''' <summary>
    ''' Insert and update share the merge procedure. The owning fixed asset's id is passed in by the
    ''' data portal as parentId.
    ''' </summary>
    Private Sub Child_Insert(parentId As Int32)
      DoInsertUpdate(parentId)
    End Sub

    Private Sub Child_Update(parentId As Int32)
      DoInsertUpdate(parentId)
    End Sub

    ''' <summary>
    ''' Deletes by this entry's Id alone. ParentId is not used.
    ''' </summary>
    Private Sub Child_DeleteSelf(ParentId As Int32)

      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm = cn.Connection.CreateCommand()
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "[fa].[deleteFixedAssetDepreciationBook]"
          cm.Parameters.AddWithValue("@FixedAssetDepreciationBookId", ReadProperty(_IdProperty))
          cm.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    Private Sub DoInsertUpdate(ParentId As Int32)

      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm = cn.Connection.CreateCommand()
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "[fa].[mergeFixedAssetDepreciationBook]"

          ' The Id travels both ways. The current Id goes in, and whatever the procedure writes
          ' back replaces it.
          Dim id As SqlClient.SqlParameter = New SqlClient.SqlParameter("@FixedAssetDepreciationBookId", SqlDbType.Int)
          id.Direction = ParameterDirection.InputOutput
          id.Value = Me.Id
          ' Bypassing property checks lets the save read every value regardless of the
          ' CanWriteProperty and authorization rules.
          Using BypassPropertyChecks
            With cm
              .Parameters.Add(id)
              .Parameters.AddWithValue("@DepreciationBookId", Me.DepreciationBook)
              .Parameters.AddWithValue("@FixedAssetId", ParentId)
              .Parameters.AddWithValue("@DepreciationMethodId", Me.DepreciationMethod)
              .Parameters.AddWithValue("@DepreciationStartDate", Me.StartDate)
              .Parameters.AddWithValue("@DepreciationEndDate", Me.EndDate)
              .Parameters.AddWithValue("@DepreciationYears", Me.NumberOfYears)
              .Parameters.AddWithValue("@DepreciationMonths", Me.NumberOfMonths)
              .Parameters.AddWithValue("@DepreciationDays", Me.NumberOfDays)
              .Parameters.AddWithValue("@DepreciationPercentage", Me.DepreciationPercentage)
              .Parameters.AddWithValue("@TotalUnits", Me.TotalUnits)
              .Parameters.AddWithValue("@SalvageValue", Me.SalvageValue)
              .Parameters.AddWithValue("@FinalRoundingAmount", Me.FinalDepreciationRoundingAmount)
              .Parameters.AddWithValue("@DepreciationFrequencyId", Me.Frequency)
              .ExecuteNonQuery()

              ' After the save, the entry carries the Id returned by the procedure, so later
              ' updates and deletes target that row.
              Me.LoadProperty(_IdProperty, CInt(id.Value))
            End With
          End Using
        End Using
      End Using
    End Sub

#End Region


  End Class
End Namespace
