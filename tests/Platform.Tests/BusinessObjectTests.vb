Imports System.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.RENBEVIK
Imports Calvefen.Vision.Platform.Admin

Public Class BusinessObjectTests

    <Fact>
    Public Sub NewSerialNumbersCheckRulesOnCreateAndOnEachChange()
        Dim numbers = NewSerialNumbers.GetObject(TrackingCommon.TrackingType.SerialAndLot)
        Assert.True(numbers.IsNew)
        Assert.Equal("A value is required", numbers.BrokenRulesCollection.GetFirstBrokenRule("FirstNumberInSequence").Description)
        Assert.Equal("A lot number must be assigned", numbers.BrokenRulesCollection.GetFirstBrokenRule("LotNumberId").Description)

        numbers.FirstNumberInSequence = "SN008"
        numbers.NumberInSequence = 3
        Assert.Equal("SN010", numbers.LastNumberInSequence)
        Assert.Equal(3, numbers.SerialNumbers.Count())
        numbers.LotNumberId = 4
        Assert.True(numbers.IsValid)

        numbers.NumberInSequence = 0
        Assert.False(numbers.IsValid)
        Dim errorFound, warningFound, informationFound As Boolean
        numbers.BrokenRuleExists(True, True, True, errorFound, warningFound, informationFound)
        Assert.True(errorFound)
        Assert.Equal("NumberInSequence", Assert.Single(numbers.GetAllBrokenRules()).Property)
    End Sub

    <Fact>
    Public Sub SegmentGroupsLoadCleanFromRowsTrackEditsAndRefuseRemoval()
        Dim table As New DataTable
        table.Columns.Add("SegmentId", GetType(Integer))
        table.Columns.Add("ReportGroupingId", GetType(Integer))
        table.Columns.Add("SegmentCode")
        table.Columns.Add("SegmentDescription")
        table.Rows.Add(7, 1, "4000", "Sales")
        table.Rows.Add(8, 2, "5000", DBNull.Value)

        Dim groups = Csla.DataPortal.FetchChild(Of SegmentReportGroupList)(New ExtendedSafeDataReader(table.CreateDataReader()))
        Assert.Equal({"4000 (Sales)", "5000 ()"}, groups.Select(Function(g) g.Account))
        Assert.False(groups.IsDirty)

        groups(1).ReportGrouping = 3
        Assert.True(groups.IsDirty)
        Assert.False(groups(0).IsDirty)
        Assert.Throws(Of InvalidOperationException)(Sub() groups.RemoveAt(0))
        Assert.Equal(2, groups.Count)
    End Sub

    <Fact>
    Public Sub EnumeratedValuesAddedByValueKeepOneDefaultAndFlagRepeats()
        Dim values = Csla.DataPortal.CreateChild(Of ExtendedPropertyValueList)()
        values.AddNew("Red", True)
        values.AddNew("Blue", True)
        Assert.Equal({"Blue"}, values.Where(Function(v) v.IsDefault).Select(Function(v) v.Value))
        Assert.False(values.AddNew("Red").IsValid)

        Dim groupValues = Csla.DataPortal.CreateChild(Of ExtendedPropertyGroupValueList)()
        groupValues.AddNew("Red", True)
        groupValues.AddNew("Blue", True)
        Assert.Equal({"Blue"}, groupValues.Where(Function(v) v.IsDefault).Select(Function(v) v.Value))
        Assert.False(groupValues.AddNew("Red").IsValid)
    End Sub

    <Fact>
    Public Sub DeviceSettingsFontSizeReadsInTheCurrentCultureAndFallsBackOnADottedSize()
        Dim file = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(DeviceSettingsInfo).Assembly.Location), "DeviceSettings.config")
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            For Each size In {"8.25", "10,5"}
                IO.File.WriteAllText(file, $"<DeviceSettings><GeneralSettings><Add Key=""UserMode"" Value=""False"" /></GeneralSettings><DisplaySettings><Add Key=""DefaultFontSize"" Value=""{size}"" /></DisplaySettings></DeviceSettings>")
                Assert.Equal(If(size = "8.25", 8.25D, 10.5D), Csla.DataPortal.Fetch(Of DeviceSettingsInfo)().DefaultFontSize)
            Next
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub SalesProcessStageTakingAHeldSortOrderShiftsTheOtherAndStaysValid()
        Dim stages = Csla.DataPortal.CreateChild(Of Calvefen.Vision.Platform.ContactManagement.SalesProcessStageList)()
        Dim first = stages.AddNew(Calvefen.Vision.Platform.Core.Enumerations.StageType.Opportunity)
        Dim second = stages.AddNew(Calvefen.Vision.Platform.Core.Enumerations.StageType.Opportunity)
        Assert.Equal({1, 2}, {first.SortOrder, second.SortOrder})

        second.SortOrder = 1
        Assert.Equal({2, 1}, {first.SortOrder, second.SortOrder})
        Assert.Null(second.BrokenRulesCollection.GetFirstBrokenRule("SortOrder"))
    End Sub

    <Fact>
    Public Sub SystemUserNeedsTheAdministratorsRoleSelectedNotJustListed()
        Dim rule = Function(selected As Boolean)
                       Dim data As New DataSet
                       Dim users = data.Tables.Add()
                       For Each name In "UserId UserName IsActive IsSystemUser CanChangePassword ChangePasswordAtIntervals ChangePasswordDays ChangePassword Email CreatedBy CreatedOn LastModifiedBy LastModifiedOn".Split(" "c)
                           users.Columns.Add(name, GetType(Object))
                       Next
                       users.Rows.Add(1, "admin", True, True, True, False, 0, False, "", "", Date.Today, "", Date.Today)
                       Dim roles = data.Tables.Add()
                       For Each name In "UserRoleId RoleId Title Active".Split(" "c)
                           roles.Columns.Add(name, GetType(Object))
                       Next
                       roles.Rows.Add(5, 1, "Administrators", selected)
                       roles.Rows.Add(6, 2, "Users", True)
                       Dim reader As New ExtendedSafeDataReader(data.CreateDataReader())
                       reader.Read()
                       Dim user = Activator.CreateInstance(GetType(User), True)
                       Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
                       GetType(User).GetMethod("Fetch", flags).Invoke(user, {reader})
                       Return CBool(GetType(User).GetMethod("SystemUsersAreAdministrators", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {user, New Csla.Validation.RuleArgs("Roles")}))
                   End Function
        Assert.True(rule(True))
        Assert.False(rule(False))
    End Sub

    <Fact>
    Public Sub TaxBoxWithNoTotalsForThePeriodYetIsFetchedAsNew()
        Dim box = Function(taxPeriodId As Object) Csla.DataPortal.FetchChild(Of Calvefen.Vision.Platform.BusinessActivity.Transaction.TaxBox)(JobCostingTests.Row(
            "TaxBoxId Code Description IsCalculationSheet Expression IsEditable ShowDecimal IsComparable TaxCodeActive AccountActive IsCalculatable " &
            "CalculatedValue TransactionAmount Value TaxPeriodId", "TaxBoxId", 4, "Code", "1A", "ShowDecimal", True, "TaxPeriodId", taxPeriodId))
        Assert.True(box(DBNull.Value).IsNew)
        Assert.False(box(3).IsNew)
    End Sub

End Class
