' Holds one store's mapping to general ledger segments and control accounts, as a CSLA child
' object that lives inside a StoreMapList owned by a Defaults root. Write access and the account
' validation rules both read the root's journal-import flags through RootParent, so the same rules
' tighten or relax with the root settings. Rows flagged IsAdmin skip the store and licensee number
' formats and the import-driven account requirements, and cannot edit those numbers or the account
' fields. Rows are created or fetched through the child data portal and saved through one merge
' procedure that returns the database key.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Security


Namespace RENBEVIK
<Serializable>
Public NotInheritable Class StoreMap
    Inherits CalvefenGeneralBusinessBase(Of StoreMap)

#Region " Properties "

    ''' <summary>
    ''' The key is read-only to callers. It is set from GetNextId on create and replaced by the key
    ''' the merge procedure returns on save.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _LicenseeNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LicenseeNumber)
    <Required(), StringLength(5)>
    Public Property LicenseeNumber As String
        Get
            Return GetProperty(_LicenseeNumberProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_LicenseeNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StoreNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StoreNumber)
    <Required()>
    Public Property StoreNumber As String
        Get
            Return GetProperty(_StoreNumberProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_StoreNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SegmentId2Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SegmentId2)
    Public Property SegmentId2 As Integer
        Get
            Return GetProperty(_SegmentId2Property)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SegmentId2Property, value)
        End Set
    End Property

    Private Shared ReadOnly _SegmentId3Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SegmentId3)
    Public Property SegmentId3 As Integer
        Get
            Return GetProperty(_SegmentId3Property)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SegmentId3Property, value)
        End Set
    End Property

    Private Shared ReadOnly _SegmentId4Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SegmentId4)
    Public Property SegmentId4 As Integer
        Get
            Return GetProperty(_SegmentId4Property)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SegmentId4Property, value)
        End Set
    End Property

    Private Shared ReadOnly _SegmentId5Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SegmentId5)
    Public Property SegmentId5 As Integer
        Get
            Return GetProperty(_SegmentId5Property)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SegmentId5Property, value)
        End Set
    End Property

    Private Shared ReadOnly _BankAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BankAccount)
    Public Property BankAccount() As Integer
        Get
            Return GetProperty(_BankAccountProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_BankAccountProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _EFTAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EFTAccount)
    Public Property EFTAccount As Integer
        Get
            Return GetProperty(_EFTAccountProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_EFTAccountProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BagControlAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BagControlAccount)
    Public Property BagControlAccount() As Integer
        Get
            Return GetProperty(_BagControlAccountProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_BagControlAccountProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _LabourControlAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourControlAccount)
    Public Property LabourControlAccount As Integer
        Get
            Return GetProperty(_LabourControlAccountProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_LabourControlAccountProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PettyCashControlAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PettyCashControlAccount)
    Public Property PettyCashControlAccount() As Integer
        Get
            Return GetProperty(_PettyCashControlAccountProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_PettyCashControlAccountProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' IsAdmin has no setter. It is only loaded, as False on create or from the IsAdmin column on
    ''' fetch, so it cannot change after load.
    ''' </summary>
    Private Shared ReadOnly _IsAdminProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsAdmin)
    Public ReadOnly Property IsAdmin As Boolean
        Get
            Return GetProperty(_IsAdminProperty)
        End Get
    End Property

    ''' <summary>
    ''' Walks up through the owning StoreMapList to the Defaults root. It returns Nothing for a
    ''' detached row, and the rules and write checks below then treat every import flag as off.
    ''' </summary>
    Private ReadOnly Property RootParent As Defaults
        Get
            Dim storeList = TryCast(Me.Parent, StoreMapList)
            If storeList IsNot Nothing Then Return storeList.RootParent Else Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' SegmentOptions is loaded lazily. The first read fetches the list with
    ''' SegmentOptionInfoList.GetList and stores it in the field manager, and later reads return
    ''' that stored copy without calling GetList again.
    ''' </summary>
    Private Shared ReadOnly _SegmentOptionProperty As PropertyInfo(Of SegmentOptionInfoList) = RegisterProperty(Of SegmentOptionInfoList)(Function(c) c.SegmentOptions)
    Private ReadOnly Property SegmentOptions As SegmentOptionInfoList
        Get
            If Me.FieldManager.FieldExists(_SegmentOptionProperty) = False Then
                LoadProperty(_SegmentOptionProperty, SegmentOptionInfoList.GetList())
            End If
            Return ReadProperty(_SegmentOptionProperty)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Gives per-field write access. Store and licensee numbers are writable only on non-admin
    ''' rows. Account fields also need a root whose matching import flag is on. Segment fields
    ''' follow only the Active flag of their segment level, whatever IsAdmin is.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        Select Case propertyName

            Case _StoreNumberProperty.Name, _LicenseeNumberProperty.Name
                Return Not IsAdmin

            ' Bag control is listed here with bank and EFT, so all three are writable whenever
            ' sales journals are imported on a non-admin row attached to a root.
            Case _BankAccountProperty.Name, _EFTAccountProperty.Name, _BagControlAccountProperty.Name
                Return (Me.IsAdmin = False AndAlso Me.RootParent IsNot Nothing AndAlso Me.RootParent.ImportSalesJournals = True)

            Case _BagControlAccountProperty.Name
                Return (Me.IsAdmin = False AndAlso Me.RootParent IsNot Nothing _
                    AndAlso Me.RootParent.ImportSalesJournals = True _
                    AndAlso (Me.RootParent.BagDepositChoice = Defaults.BagDepositOption.DepositByBag _
                    OrElse Me.RootParent.BagDepositChoice = Defaults.BagDepositOption.DepositByDayTotal))

            Case _PettyCashControlAccountProperty.Name
                Return (Me.IsAdmin = False AndAlso Me.RootParent IsNot Nothing AndAlso Me.RootParent.ImportPettyCashJournals = True)

            Case _LabourControlAccountProperty.Name
                Return (Me.IsAdmin = False AndAlso Me.RootParent IsNot Nothing AndAlso Me.RootParent.ImportMonthEndJournals = True)

            ' GetItem is expected to return an entry for each of levels 2 to 5. These four cases
            ' and SegmentRequired both read Active or Required from it.
            Case _SegmentId2Property.Name
                Return Me.SegmentOptions.GetItem(Segment.SegmentPriorityLevel.Level2).Active

            Case _SegmentId3Property.Name
                Return Me.SegmentOptions.GetItem(Segment.SegmentPriorityLevel.Level3).Active

            Case _SegmentId4Property.Name
                Return Me.SegmentOptions.GetItem(Segment.SegmentPriorityLevel.Level4).Active

            Case _SegmentId5Property.Name
                Return Me.SegmentOptions.GetItem(Segment.SegmentPriorityLevel.Level5).Active

            Case Else
                Return MyBase.CanWriteProperty(propertyName)

        End Select
    End Function

    ''' <summary>
    ''' Each rule is tied to one property. CSLA reruns that rule when the property changes, and
    ''' Child_Fetch runs all of them after loading. StoreNumber carries two rules, format and
    ''' uniqueness.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        Me.ValidationRules.AddRule(Of StoreMap)(AddressOf PettyCashControlRequired, _PettyCashControlAccountProperty)
        Me.ValidationRules.AddRule(Of StoreMap)(AddressOf LabourControlRequired, _LabourControlAccountProperty)
        Me.ValidationRules.AddRule(Of StoreMap)(AddressOf EFTAccountRequired, _EFTAccountProperty)
        Me.ValidationRules.AddRule(Of StoreMap)(AddressOf BankAccountRequired, _BankAccountProperty)
        Me.ValidationRules.AddRule(Of StoreMap)(AddressOf BagControlAccountRequired, _BagControlAccountProperty)
        Me.ValidationRules.AddRule(Of StoreMap)(AddressOf SegmentRequired, _SegmentId2Property)
        Me.ValidationRules.AddRule(Of StoreMap)(AddressOf SegmentRequired, _SegmentId3Property)
        Me.ValidationRules.AddRule(Of StoreMap)(AddressOf SegmentRequired, _SegmentId4Property)
        Me.ValidationRules.AddRule(Of StoreMap)(AddressOf SegmentRequired, _SegmentId5Property)
        Me.ValidationRules.AddRule(Of StoreMap)(AddressOf ValidStoreNumber, _StoreNumberProperty)
        Me.ValidationRules.AddRule(Of StoreMap)(AddressOf CheckUniqueStores, _StoreNumberProperty)
        Me.ValidationRules.AddRule(Of StoreMap)(AddressOf ValidLicenseeNumber, _LicenseeNumberProperty)
    End Sub

    ''' <summary>
    ''' Scans every sibling in the parent list, this row included, and fails on the first other row
    ''' with the same store number. A detached row always passes.
    ''' </summary>
    Private Shared Function CheckUniqueStores(ByVal target As StoreMap, ByVal e As RuleArgs) As Boolean
        If target.Parent IsNot Nothing Then
            For Each store In DirectCast(target.Parent, StoreMapList)
                If target.StoreNumber = store.StoreNumber AndAlso target.Id <> store.Id Then 'Id check added to Prevent duplicate-check against its-self
                    e.Description = "Duplicate store numbers are not allowed"
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' The anchored pattern needs exactly four digits, so "0123" passes while "123" and "01234"
    ''' fail. Admin rows pass whatever the value is.
    ''' </summary>
    Private Shared Function ValidStoreNumber(ByVal target As StoreMap, ByVal e As RuleArgs) As Boolean
        If Not target.IsAdmin AndAlso Not Csla.Validation.CommonRules.RegExMatch(target, New Csla.Validation.CommonRules.RegExRuleArgs(e.PropertyName, "^[0-9][0-9][0-9][0-9]$")) Then
            e.Description = "The store number must be 4 numeric digits"
            Return False
        End If
        Return True
    End Function

    Private Shared Function ValidLicenseeNumber(ByVal target As StoreMap, ByVal e As RuleArgs) As Boolean
        ' This pattern has no ^ or $ anchors, so RegExMatch succeeds when five consecutive digits
        ' appear anywhere in the value. Length is checked separately by the StringLength(5)
        ' attribute on the property.
        If Not target.IsAdmin AndAlso Not Csla.Validation.CommonRules.RegExMatch(target, New Csla.Validation.CommonRules.RegExRuleArgs(e.PropertyName, "[0-9][0-9][0-9][0-9][0-9]")) Then
            e.Description = "The licensee number must be 5 numeric digits"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Finds the segment level from the property name. For "SegmentId3", Remove(0, 9) drops
    ''' "SegmentId" and leaves "3", which is parsed to 3 and cast to the enum. This depends on the
    ''' property names keeping that prefix and on the enum's values matching the digit.
    ''' </summary>
    Private Shared Function SegmentRequired(ByVal target As StoreMap, ByVal e As RuleArgs) As Boolean
        Dim level As Segment.SegmentPriorityLevel = CType(Integer.Parse(e.PropertyName.Remove(0, 9)), Segment.SegmentPriorityLevel)
        ' A segment whose option is Required must hold a value of at least 1, so 0 counts as not
        ' chosen. The error message uses the segment option's own Description.
        If target.SegmentOptions.GetItem(level).Required AndAlso Not Csla.Validation.CommonRules.IntegerMinValue(target, New Csla.Validation.CommonRules.IntegerMinValueRuleArgs(e.PropertyName, 1)) Then
            e.Description = String.Format("The {0} field is required", target.SegmentOptions.GetItem(level).Description)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Journal posting must always be allowed on the account. The account itself is required only
    ''' when the root imports petty cash journals and the row is not admin. The rule returns False
    ''' with the helper's description if ValidGeneralLedgerAccount fails, and otherwise returns
    ''' BalanceSheetAccountWarning's result.
    ''' </summary>
    Private Shared Function PettyCashControlRequired(ByVal target As StoreMap, ByVal e As RuleArgs) As Boolean
        Dim args As New Validation.CommonRules.ValidGeneralLedgerAccountArgs(e.PropertyName)
        args.RequireAllowJournals = True

        ' With no root the null-conditional gives Nothing. VB's If treats that as False, so the
        ' Else branch runs and the account is optional.
        If target.RootParent?.ImportPettyCashJournals AndAlso Not target.IsAdmin Then
            args.RequireAccount = True
        Else
            args.RequireAccount = False
        End If

        If Not Validation.CommonRules.ValidGeneralLedgerAccount(target, args) Then
            e.Description = args.Description
            Return False
        End If

        Return Validation.CommonRules.BalanceSheetAccountWarning(target, e)
    End Function

    ''' <summary>
    ''' Same pattern as the petty cash rule, but the account is required only when month-end
    ''' journals are imported on a non-admin row.
    ''' </summary>
    Private Shared Function LabourControlRequired(ByVal target As StoreMap, ByVal e As RuleArgs) As Boolean
        Dim args As New Validation.CommonRules.ValidGeneralLedgerAccountArgs(e.PropertyName)
        args.RequireAllowJournals = True

        If target.RootParent?.ImportMonthEndJournals AndAlso Not target.IsAdmin Then
            args.RequireAccount = True
        Else
            args.RequireAccount = False
        End If

        If Not Validation.CommonRules.ValidGeneralLedgerAccount(target, args) Then
            e.Description = args.Description
            Return False
        End If

        Return Validation.CommonRules.BalanceSheetAccountWarning(target, e)
    End Function

    ''' <summary>
    ''' Same pattern again, with the requirement driven by the sales journal import flag.
    ''' </summary>
    Private Shared Function EFTAccountRequired(ByVal target As StoreMap, ByVal e As RuleArgs) As Boolean
        Dim args As New Validation.CommonRules.ValidGeneralLedgerAccountArgs(e.PropertyName)
        args.RequireAllowJournals = True

        If target.RootParent?.ImportSalesJournals AndAlso Not target.IsAdmin Then
            args.RequireAccount = True
        Else
            args.RequireAccount = False
        End If

        If Not Validation.CommonRules.ValidGeneralLedgerAccount(target, args) Then
            e.Description = args.Description
            Return False
        End If

        Return Validation.CommonRules.BalanceSheetAccountWarning(target, e)
    End Function

    ''' <summary>
    ''' Bank accounts are checked against BankAccountDetailInfo, not the general ledger helper. The
    ''' rule passes early only when the account is not needed (no sales import, or an admin row) and
    ''' the value is 0.
    ''' </summary>
    Private Shared Function BankAccountRequired(target As StoreMap, e As RuleArgs) As Boolean
        If (Not If(target.RootParent?.ImportSalesJournals, False) OrElse target.IsAdmin) AndAlso target.BankAccount = 0 Then
            Return True
        Else
            Dim bankAccountInfo = BankAccountDetailInfo.GetObject(target.BankAccount)
            If Not bankAccountInfo.IsValid Then
                e.Description = "Bank Account is not valid"
                Return False
            End If
            If Not bankAccountInfo.Active Then
                e.Description = "Bank Account is not active"
                Return False
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Bag control is required only for a non-admin row whose root imports sales journals and whose
    ''' bag deposit choice is DepositByBag or AccrueByDayTotal. Any other choice, or no root, makes
    ''' it optional. It still has to pass the ledger and journal-posting checks when a value is
    ''' given.
    ''' </summary>
    Private Shared Function BagControlAccountRequired(ByVal target As StoreMap, ByVal e As RuleArgs) As Boolean
        Dim args As New Validation.CommonRules.ValidGeneralLedgerAccountArgs(e.PropertyName)
        args.RequireAllowJournals = True

        Dim root = target.RootParent
        If root IsNot Nothing AndAlso root.ImportSalesJournals AndAlso Not target.IsAdmin Then
            If root.BagDepositChoice = Defaults.BagDepositOption.DepositByBag OrElse root.BagDepositChoice = Defaults.BagDepositOption.AccrueByDayTotal Then
                args.RequireAccount = True
            Else
                args.RequireAccount = False
            End If
        Else
            args.RequireAccount = False
        End If

        If Not Validation.CommonRules.ValidGeneralLedgerAccount(target, args) Then
            e.Description = args.Description
            Return False
        End If

        Return Validation.CommonRules.BalanceSheetAccountWarning(target, e)
    End Function

#Region " Criteria "

    ''' <summary>
    ''' Builds a row from the reader's current record through the child data portal, which ends in
    ''' Child_Fetch. The caller owns the reader and its position.
    ''' </summary>
    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As StoreMap
        Return DataPortal.FetchChild(Of StoreMap)(dr)
    End Function

    ''' <summary>
    ''' Creates a new row through the child data portal, which runs Child_Create.
    ''' </summary>
    Friend Shared Function NewObject() As StoreMap
        Return DataPortal.CreateChild(Of StoreMap)()
    End Function

    ''' <summary>
    ''' Id and IsAdmin are loaded before the base Child_Create runs, so the base logic sees a row
    ''' that already has its temporary key and is marked non-admin.
    ''' </summary>
    Protected Overrides Sub Child_Create()
        MyBase.LoadProperty(_IdProperty, GetNextId())
        MyBase.LoadProperty(_IsAdminProperty, False)
        MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Setting DisableIEditableObject means the row takes no part in CSLA's IEditableObject
    ''' support, so data-binding BeginEdit and CancelEdit calls are not applied to it.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
        MyBase.DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' Uses LoadProperty so that fetching neither marks the row dirty nor runs per-property rules.
    ''' CheckRules at the end then validates every rule once against the loaded values, and any
    ''' broken rules show straight away.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            MyBase.LoadProperty(_IdProperty, .GetInteger("StoreMapId"))
            MyBase.LoadProperty(_StoreNumberProperty, .GetString("StoreNumber"))
            MyBase.LoadProperty(_LicenseeNumberProperty, .GetString("LicenseeNumber"))
            MyBase.LoadProperty(_SegmentId2Property, .GetInteger("SegmentId2"))
            MyBase.LoadProperty(_SegmentId3Property, .GetInteger("SegmentId3"))
            MyBase.LoadProperty(_SegmentId4Property, .GetInteger("SegmentId4"))
            MyBase.LoadProperty(_SegmentId5Property, .GetInteger("SegmentId5"))
            MyBase.LoadProperty(_BankAccountProperty, .GetInteger("BankAccountId"))
            MyBase.LoadProperty(_EFTAccountProperty, .GetInteger("EFTAccountId"))
            MyBase.LoadProperty(_BagControlAccountProperty, .GetInteger("BagControlAccountId"))
            MyBase.LoadProperty(_LabourControlAccountProperty, .GetInteger("LabourControlAccountId"))
            MyBase.LoadProperty(_PettyCashControlAccountProperty, .GetInteger("PettyCashControlAccountId"))
            MyBase.LoadProperty(_IsAdminProperty, .GetBoolean("IsAdmin"))
            Me.CheckRules()
        End With
    End Sub

    Private Sub Child_Insert(owner As Defaults)
        Me.DoInsertUpdate(owner)
    End Sub

    Private Sub Child_Update(owner As Defaults)
        Me.DoInsertUpdate(owner)
    End Sub

    ''' <summary>
    ''' Removes the row by its Id on the platform company connection. Nothing else about the row is
    ''' sent.
    ''' </summary>
    Private Sub Child_DeleteSelf(owner As Defaults)
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[renbevik].[deleteStoreMap]"
                With cmd
                    .Parameters.AddWithValue("@StoreMapId", Me.Id)
                    .ExecuteNonQuery()
                End With
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sends every mapped field to the merge procedure on the platform company connection. The user
    ''' name comes from the current principal, and the modified date is today's date with the time
    ''' removed.
    ''' </summary>
    Private Sub DoInsertUpdate(owner As Defaults)
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[renbevik].[mergeStoreMap]"
                With cmd
                    ' @StoreMapId is InputOutput. It carries the current Id in (the GetNextId
                    ' value for a new row) and carries back the key the procedure reports.
                    Dim param = New SqlParameter("@StoreMapId", SqlDbType.Int) With {
                        .Direction = ParameterDirection.InputOutput,
                        .Value = Me.Id
                    }
                    .Parameters.Add(param)
                    .Parameters.AddWithValue("@StoreNumber", StoreNumber)
                    .Parameters.AddWithValue("@LicenseeNumber", LicenseeNumber)
                    .Parameters.AddWithValue("@SegmentId2", SegmentId2)
                    .Parameters.AddWithValue("@SegmentId3", SegmentId3)
                    .Parameters.AddWithValue("@SegmentId4", SegmentId4)
                    .Parameters.AddWithValue("@SegmentId5", SegmentId5)
                    .Parameters.AddWithValue("@BankAccountId", BankAccount)
                    .Parameters.AddWithValue("@EFTAccountId", EFTAccount)
                    .Parameters.AddWithValue("@BagControlAccountId", BagControlAccount)
                    .Parameters.AddWithValue("@LabourControlAccountId", LabourControlAccount)
                    .Parameters.AddWithValue("@PettyCashControlAccountId", PettyCashControlAccount)
                    .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                    .Parameters.AddWithValue("@LastModifiedOn", DateTime.Now.Date)
                    .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    .ExecuteNonQuery()
                    ' The returned key replaces Id after the call, so a later save or delete of a
                    ' new row uses the stored key. If the procedure raises an error,
                    ' ExecuteNonQuery throws first and Id stays unchanged.
                    MyBase.LoadProperty(_IdProperty, Convert.ToInt32(param.Value))
                End With
            End Using
        End Using
    End Sub

#End Region

End Class
End Namespace
