' Collects the description, start date and three frequencies that are used to build a new TaxYear.
' NewObject goes through the data portal, whose create hook loads Monthly frequencies, a start
' date from a database function, and a description derived from that date. The start date can be
' written only when the TaxYear table was empty at creation time. A rule on the start date rejects
' dates inside an existing tax period and otherwise refreshes the description. CreateTaxYear
' passes this object to TaxYear.NewObject only when it is valid.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace BusinessActivity

    <Serializable()>
    Public NotInheritable Class NewTaxYearCriteria
        Inherits CalvefenGeneralBusinessBase(Of NewTaxYearCriteria)

#Region " Business Methods "

        ''' <summary>
        ''' The values are not consecutive and zero is not a member, so integers cast to Frequency
        ''' must use exactly these numbers.
        ''' </summary>
        Public Enum Frequency
            Monthly = 1
            BiMonthly = 2
            Quarterly = 3
            HalfYearly = 6
            Yearly = 12
        End Enum

        ''' <summary>
        ''' Returns a fixed 1 for every instance, whatever its data.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 1
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        <Required(), StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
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

#Region "TaxFrequency"

        Private Shared ReadOnly _TaxFrequencyProperty As PropertyInfo(Of Frequency) = RegisterProperty(Of Frequency)(Function(c) c.TaxFrequency)

        Public Property TaxFrequency As Frequency
            Get
                Return GetProperty(_TaxFrequencyProperty)
            End Get
            Set(value As Frequency)
                SetProperty(_TaxFrequencyProperty, value)
            End Set
        End Property

#End Region

#Region "PayrollFrequency"

        Private Shared ReadOnly _PayrollFrequencyProperty As PropertyInfo(Of Frequency) = RegisterProperty(Of Frequency)(Function(c) c.PayrollFrequency)

        Public Property PayrollFrequency As Frequency
            Get
                Return GetProperty(_PayrollFrequencyProperty)
            End Get
            Set(value As Frequency)
                SetProperty(_PayrollFrequencyProperty, value)
            End Set
        End Property

#End Region

#Region "WithHoldingFrequency"

        Private Shared ReadOnly _WithHoldingFrequencyProperty As PropertyInfo(Of Frequency) = RegisterProperty(Of Frequency)(Function(c) c.WithHoldingFrequency)

        Public Property WithHoldingFrequency As Frequency
            Get
                Return GetProperty(_WithHoldingFrequencyProperty)
            End Get
            Set(value As Frequency)
                SetProperty(_WithHoldingFrequencyProperty, value)
            End Set
        End Property

#End Region

        '''<summary> Causes the creation of a new TaxYear object from the criteria information.</summary>
        '''<remarks>A null reference will be returned if the criteria is not valid.</remarks>
        Public Function CreateTaxYear() As TaxYear

            ' IsValid includes the start date rule, which runs a database query.
            If IsValid Then
                Return TaxYear.NewObject(Me)
            Else
                Return Nothing
            End If

        End Function
#End Region

#Region "Validation Rules"

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' The flag is computed once in DataPortal_Create, so this check does not query the
            ' database again.
            If (propertyName.Equals(_StartDateProperty.Name) AndAlso
              Not _CanWriteStartDate) Then Return False

            Return MyBase.CanWriteProperty(propertyName)

        End Function

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf StartDateValidated, _StartDateProperty)

        End Sub
        Private Shared Function StartDateValidated(target As NewTaxYearCriteria, e As Csla.Validation.RuleArgs) As Boolean

            ' BETWEEN is inclusive, so a date equal to an existing period's StartDate or EndDate
            ' counts as already covered.
            Dim sql = String.Format("IF EXISTS (SELECT NULL FROM {0} WHERE (@StartDate BETWEEN {1} AND {2})) SELECT CONVERT(BIT, 1) ELSE SELECT CONVERT(BIT, 0)", "[ba].[TaxPeriod]", "StartDate", "EndDate")
            Dim result = ScalarCommand.Execute(Of Boolean)(sql, "@StartDate", target.StartDate)

            If (result) Then

                e.Description = "A tax year already exists with the start date in it."

                Return False

            Else

                ' On success the description is overwritten, so any description the user typed is
                ' replaced each time this rule passes.
                target.Description = target.GetDefaultDescription

            End If

            Return True

        End Function

#End Region

#Region " Factory Methods "

        Public Shared Function NewObject() As NewTaxYearCriteria
            Return DataPortal.Create(Of NewTaxYearCriteria)()
        End Function

        Private Sub New()
        End Sub

#End Region

#Region " Data Access & Factory Hooks "

        Protected Overrides Sub DataPortal_Create()

            LoadProperty(Of Frequency)(_TaxFrequencyProperty, Frequency.Monthly)
            LoadProperty(Of Frequency)(_PayrollFrequencyProperty, Frequency.Monthly)
            LoadProperty(Of Frequency)(_WithHoldingFrequencyProperty, Frequency.Monthly)

            ' The start date must be loaded before the description, because GetDefaultDescription
            ' reads StartDate. LoadProperty sets values without going through CanWriteProperty, so
            ' the defaults load even when the start date is locked.
            LoadProperty(Of DateTime)(_StartDateProperty, GetDefaultStartDate)
            LoadProperty(Of String)(_DescriptionProperty, GetDefaultDescription)

            ' This is captured only once, so a TaxYear row added later does not relock an instance
            ' that has already been created.
            _CanWriteStartDate = CanWriteStartDate()

            MyBase.DataPortal_Create()

        End Sub
        ''' <summary>
        ''' Calculates the default start date
        ''' </summary>
        Private Function GetDefaultStartDate() As Date

            ' Calls a parameterless scalar database function and returns its date unchanged.
            Return ScalarCommand.Execute(Of Date)(String.Format("SELECT {0}()", "[ba].[getDefaultStartDate]"))

        End Function

        Private Function GetDefaultDescription() As String

            Dim descriptionFormat = "{0}{1}{2} Tax Year"
            ' The end date is one year after the start minus a day. For example, a start of 6
            ' April 2023 ends on 5 April 2024; the years differ, so this gives "2023-2024 Tax
            ' Year". A start of 1 January 2023 ends on 31 December 2023, which gives "2023 Tax
            ' Year".
            Return String.Format(descriptionFormat, StartDate.Year, If(StartDate.Year < StartDate.AddYears(1).AddDays(-1).Year, "-", ""), If(StartDate.Year >= StartDate.AddYears(1).AddDays(-1).Year, "", StartDate.AddYears(1).AddDays(-1).Year.ToString))

        End Function
        Private _CanWriteStartDate As Boolean

        Private Function CanWriteStartDate() As Boolean

            ' True only when the TaxYear table has zero rows. In that case the first tax year may
            ' choose its start date, and later ones keep the default.
            Return (ScalarCommand.Execute(Of Int32)(String.Format("SELECT COUNT(*) FROM {0}", "[ba].[TaxYear]")) = 0)

        End Function

#End Region

    End Class

End Namespace
