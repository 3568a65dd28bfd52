Imports System.Data
Imports Calvefen.Vision.Platform
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Core.UnitManagement.Enumerations
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Public Class CoreTests

    Private Class Period
        Implements IDateRange
        Public Property StartDate As Date Implements IDateRange.StartDate
        Public Property EndDate As Date Implements IDateRange.EndDate
        Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
    End Class

    Private Class Line
        Inherits CalvefenGeneralBusinessBase(Of Line)
        Public Property Code As String
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property
    End Class

    <Fact>
    Public Sub MathsParserClampsPlainNumbersAndRefusesUnknownNames()
        Dim parser As New MathsExpressionParser
        Assert.Equal(922337203685477D, parser.Calculate("99999999999999999"))
        Assert.Equal(2.5D, parser.Calculate("2.5"))
        Assert.Equal(0D, parser.Calculate("1+System.IO.File.Delete(x)"))
        Assert.Contains("unsupported", parser.Error)
    End Sub

    <Fact>
    Public Sub MathsParserPrefixesEachMathNameOnce()
        Dim refine = GetType(MathsExpressionParser).GetMethod("RefineEvaluationString", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Assert.Equal("Math.Exp(1)*Math.E", refine.Invoke(New MathsExpressionParser, New Object() {"Exp(1)*E"}))
        Assert.Equal("Math.Abs(-2)*Math.Abs(3)", refine.Invoke(New MathsExpressionParser, New Object() {"abs(-2)*Abs(3)"}))
    End Sub

    <Fact>
    Public Sub CSharpCompileErrorsAreParsed()
        Dim code As New DynamicAssembly With {.Provider = DynamicAssembly.ProviderType.CSharp}
        code.Add(DynamicType.FromSource("class Broken { int x = ; }"))
        Assert.NotEmpty(code.Compile())
    End Sub

    <Fact>
    Public Sub DateRangeRuleFailsOnTheEditedDateOnly()
        Dim range As New Period With {.StartDate = #3/1/2024#, .EndDate = #2/1/2024#}
        Dim e As New Csla.Validation.RuleArgs("EndDate")
        Assert.False(CommonRules.ValidFinancialDateRange(range, e))
        Assert.Equal("This end date cannot be less than the start date.", e.Description)
        range.EndDate = #3/1/2024#
        Assert.True(CommonRules.ValidFinancialDateRange(range, New Csla.Validation.RuleArgs("StartDate")))
    End Sub

    <Fact>
    Public Sub RequiredTreatsDefaultsAsMissingButNotFalse()
        Dim required As New RequiredAttribute
        Assert.False(required.IsValid(0))
        Assert.False(required.IsValid("  "))
        Assert.False(required.IsValid(CType(0, BudgetType)))
        Assert.True(required.IsValid(False))
        Assert.True(New ReportRequiredAttribute().IsValid("  "))
    End Sub

    <Fact>
    Public Sub EmptyProductPassesTheServiceAndJobProductRules()
        Assert.True(CommonRules.ValidServiceProduct(New With {.Account = 0}, New Csla.Validation.RuleArgs("Account")))
        Assert.True(CommonRules.ValidJobProduct(New With {.Account = 0}, New Csla.Validation.RuleArgs("Account")))
    End Sub

    <Fact>
    Public Sub TaxNumberRulesAcceptValidIrishAndIrdNumbers()
        Dim rule = Function(name As String, number As String) CBool(GetType(CountryRules).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, New Object() {New With {.Number = number}, New Csla.Validation.RuleArgs("Number")}))
        Assert.True(rule("ValidIrishTaxNumber", "IE1234562IE"))
        Assert.True(rule("ValidIrishTaxNumber", "IE1234567fa"))
        Assert.True(rule("ValidIRD", "10070490"))
    End Sub

    <Fact>
    Public Sub DuplicateCodeClearsWhenTheOtherLineIsDeletedOrBlanked()
        Dim list As New ComponentModel.BindingList(Of Line)
        Dim rechecked As New List(Of Line)
        Dim codes As New NoDuplicateItems(Of String, Line)(list, Nothing, Nothing, Function(x) x.Id, Nothing, Function(x) x.Code, Sub(x) rechecked.Add(x))
        Dim first As New Line With {.Code = "A"}, second As New Line With {.Code = "A"}
        list.Add(first) : list.Add(second)
        Assert.True(codes.IsDuplicate(first))
        rechecked.Clear()
        list.RemoveAt(1)
        Assert.False(codes.IsDuplicate(first))
        Assert.Contains(first, rechecked)
        list.Add(second)
        first.Code = Nothing
        list.ResetItem(0)
        Assert.False(codes.IsDuplicate(first))
        Assert.False(codes.IsDuplicate(second))
    End Sub

    <Fact>
    Public Sub ReaderParsesBooleansAndRejectsOtherText()
        Dim table As New DataTable
        table.Columns.Add("A") : table.Columns.Add("B") : table.Columns.Add("C")
        table.Rows.Add("false", "1", " 1")
        Using reader As New ExtendedSafeDataReader(table.CreateDataReader())
            reader.Read()
            Assert.False(reader.ParseBoolean("A"))
            Assert.True(reader.ParseBoolean("B"))
            Assert.ThrowsAny(Of System.Exception)(Function() reader.ParseBoolean("C"))
        End Using
    End Sub

    <Fact>
    Public Sub StoredConnectionTextDecodesBackToItself()
        Dim text As String = "Server=127.0.0.1;Database=Common"
        Assert.NotEqual(text, ConnectionManager.EncryptDecrypt(text))
        Assert.Equal(text, ConnectionManager.EncryptDecrypt(ConnectionManager.EncryptDecrypt(text)))
    End Sub

    <Fact>
    Public Sub LicenceHashFailsForChangedText()
        Dim hash As String = PasswordHash.createSaltedSHA1Hash("<SiteLicense><Users>5</Users></SiteLicense>")
        Assert.True(PasswordHash.compareHash("<SiteLicense><Users>5</Users></SiteLicense>", hash))
        Assert.False(PasswordHash.compareHash("<SiteLicense><Users>50</Users></SiteLicense>", hash))
    End Sub

    <Fact>
    Public Sub CubicCentimetresAreMetricAndCubic()
        Dim manager As VolumeUnitManager = Units.Volume
        Assert.True(manager.IsMetric(VolumeUnit.CubicCentimetre))
        Assert.True(manager.IsCubic(VolumeUnit.CubicCentimetre))
        Assert.False(manager.IsMetric(VolumeUnit.GallonUS))
    End Sub

    <Fact>
    Public Sub PostingsKeepBothAmountsOfAMixedSignLine()
        Dim cr = CRPosting.NewObject(1, 1, 100D, -50D, 0D, 100D, -50D, 0D, 1, True, 1D, "", "", "", #3/1/2024#, TransactionType.CustomerJournal, Nothing)
        Dim dr = DRPosting.NewObject(1, 1, 100D, -50D, 0D, 100D, -50D, 0D, 1, True, 1D, "", "", "", #3/1/2024#, TransactionType.CustomerJournal, Nothing)
        Dim jc = JCPosting.NewAccountCost(1, 1, 1, 1D, 100D, -50D, 0D, "", "", "", #3/1/2024#, TransactionType.Journal, 0, 0, 0)
        Assert.Equal({150D, 0D, 150D, 0D}, {cr.Debit, cr.Credit, cr.ForeignDebit, cr.ForeignCredit})
        Assert.Equal({150D, 0D, 150D, 0D}, {dr.Debit, dr.Credit, dr.ForeignDebit, dr.ForeignCredit})
        Assert.Equal({150D, 0D}, {jc.Debit, jc.Credit})
    End Sub

    <Fact>
    Public Sub FirstContactAddedToAnEmptyListIsPrimary()
        Dim contacts = Csla.DataPortal.CreateChild(Of Common.ContactList)(Common.ContactList.ContactType.Customer)
        Dim first As Common.Contact = contacts.AddNew()
        Dim second As Common.Contact = contacts.AddNew()
        Assert.True(first.IsPrimary)
        Assert.False(second.IsPrimary)
    End Sub

End Class
