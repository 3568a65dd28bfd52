' Holds the options and candidate sales order lines for releasing orders to picking, and turns the
' selected lines into sales picks. RefreshList loads the lines for Locations, updates their stock
' availability and re-runs their rules. The select and unselect methods change many lines with
' list events held back, then raise one change notice. GeneratePicksReadyToProcess groups the
' selected lines by GeneratePicksBy and builds one SalesPick per group, carrying each line's
' quantity across. Saving runs a per-user delete procedure and then saves the child fields in one
' transaction scope, while the ITransaction and IMaterials members do nothing or return fixed
' defaults.
Imports System.Security
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Exceptions
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Common.Transaction

Imports Csla.Validation

Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors.Transaction

    ''' <summary>
    ''' Created only through GetObject, because the constructor is private and DataPortal_Fetch
    ''' loads nothing, so Lines stays unset until RefreshList is called.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SalesOrderRelease
        Inherits CalvefenGeneralBusinessBase(Of SalesOrderRelease)
        Implements Platform.Common.Transaction.IMaterials

#Region " Business Methods "

        Public Overrides ReadOnly Property Id As Integer
            Get
                ' A constant, so every instance reports the same identity whatever its state.
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' A change to this flag fires CheckRulesOnLines, which re-runs the rules on every loaded
        ''' line.
        ''' </summary>
        Private Shared ReadOnly _EnforceStopDeliveryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EnforceStopDelivery)

        Public Property EnforceStopDelivery As Boolean
            Get
                Return GetProperty(_EnforceStopDeliveryProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_EnforceStopDeliveryProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Passed to Lines.SelectedLinesGroupedBy in GeneratePicksReadyToProcess, and each group
        ''' that comes back becomes one SalesPick; for example, three groups give three picks.
        ''' </summary>
        Public Enum GeneratePicksByType
            Order
            Customer
            CustomerGroup
            CustomerSortCode
            Location
            ProductGroup
            ProductSortCode
            AnalysisCode
            SalesRepresentative
            Project
            All
        End Enum
        Private Shared ReadOnly _GeneratePicksByProperty As PropertyInfo(Of GeneratePicksByType) = RegisterProperty(Of GeneratePicksByType)(Function(c) c.GeneratePicksBy)

        Public Property GeneratePicksBy As GeneratePicksByType
            Get
                Return GetProperty(_GeneratePicksByProperty)
            End Get
            Set(value As GeneratePicksByType)
                SetProperty(_GeneratePicksByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Like EnforceStopDelivery, a change here fires CheckRulesOnLines so the line rules are
        ''' checked again.
        ''' </summary>
        Private Shared ReadOnly _FullyPickLinesOnlyProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.FullyPickLinesOnly)

        Public Property FullyPickLinesOnly As Boolean
            Get
                Return GetProperty(_FullyPickLinesOnlyProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_FullyPickLinesOnlyProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Checked by CommonRules.ValidUser and copied to the Picker of every pick that
        ''' GeneratePicksReadyToProcess builds.
        ''' </summary>
        Private Shared ReadOnly _DefaultPickerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DefaultPicker)

        Public Property DefaultPicker As Integer
            Get
                Return GetProperty(_DefaultPickerProperty)
            End Get
            Set(value As Integer)
                SetProperty(_DefaultPickerProperty, value)
            End Set
        End Property

        'Save 'within a location' values to this variable, this will pre-fill the
        'location selection control which will automatically fire off a location 
        'based refresh of the sales order line list.
        Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Locations)

        ''' <summary>
        ''' Read only by RefreshList, which hands it to SalesOrderLineReleaseList.GetList to choose
        ''' which lines to load.
        ''' </summary>
        Public Property Locations As String
            Get
                Return GetProperty(_LocationsProperty)
            End Get
            Set(value As String)
                SetProperty(_LocationsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LinesProperty As PropertyInfo(Of SalesOrderLineReleaseList) = RegisterProperty(Of SalesOrderLineReleaseList)(Function(c) c.Lines)

        ''' <summary>
        ''' Read-only: the list is never edited in place from outside, and RefreshList replaces it
        ''' as a whole through LoadProperty.
        ''' </summary>
        Public ReadOnly Property Lines As SalesOrderLineReleaseList
            Get
                Return GetProperty(_LinesProperty)
            End Get
        End Property

#End Region

        Protected Overrides ReadOnly Property BypassSecurityChecks() As Boolean
            Get
                ' Uses the same CanAccess check that GetObject demands before it returns an
                ' instance.
                Return CanAccess()
            End Get
        End Property

#Region " Public Methods "

        ''' <summary>
        ''' Checks in order: pick add and access rights first, then error-level broken rules, then
        ''' at least one selected line; a Nothing Lines gives False.
        ''' </summary>
        Public Function CanGeneratePicks() As Boolean

            If SalesPick.CanAdd() AndAlso SalesPick.CanAccess Then

                ' Only broken rules of Error severity block generation; warnings and information
                ' rules do not.
                If GetAllBrokenRules.Any(Function(obj) obj.Severity = RuleSeverity.Error) Then Return False

                Return Lines IsNot Nothing AndAlso Lines.Any(Function(obj) obj.Selected)

            End If

            Return False

        End Function

        Public Function GeneratePicksReadyToProcess() As List(Of SalesPick)

            ' Callers can test CanGeneratePicks first to avoid this exception.
            If Not CanGeneratePicks() Then Throw New InvalidOperationException("Unable to generate picks due to security access, broken rules or no lines selected")

            Dim _Picks As New List(Of SalesPick)

            ' Each group of selected lines is handled on its own, and each gives exactly one pick.
            For Each item In Lines.SelectedLinesGroupedBy(GeneratePicksBy)

                Dim _lines = item.ToList

                ' The pick is built from the group's order line ids, so its lines take their
                ' quantities from the pick factory and are corrected in the loop below.
                Dim _pick = SalesPick.NewSalesPickFromSalesOrderLines(_lines.ConvertAll(Of Integer)(Function(obj) obj.SalesOrderLineId))
                _pick.Picker = DefaultPicker

                For Each line In _lines
                    ' A local copy of the loop variable, so the lambda does not capture the
                    ' iteration variable itself.
                    Dim lineLocal = line
                    ' Pick lines are matched to release lines by source order line id, not by
                    ' position.
                    Dim _newLine = _pick.Lines.FirstOrDefault(Function(obj) obj.SourceOrderLineId = lineLocal.SalesOrderLineId)
                    ' A release line with no matching pick line is skipped, so its quantity is
                    ' simply not copied.
                    If Not _newLine Is Nothing Then _newLine.QuantityToPick = lineLocal.QuantityToPick
                Next

                _Picks.Add(_pick)

            Next

            ' The picks are returned unsaved; this method does not persist them.
            Return _Picks

        End Function

        ''' <summary>
        ''' Replaces the list first, then updates stock availability, then re-runs the line rules,
        ''' so the rules see the refreshed availability.
        ''' </summary>
        Public Sub RefreshList()

            LoadProperty(_LinesProperty, SalesOrderLineReleaseList.GetList(Locations))
            Lines.UpdateStockAvailability()

            Lines.CheckRules()

        End Sub

        Public Sub UnSelectAllLines()

            ' Holding back ListChanged stops bound views from getting one event per line; a single
            ' property change is raised at the end instead.
            Lines.RaiseListChangedEvents = False

            Try
                ' Works over a ToList snapshot, so the list is not walked directly while its items
                ' change.
                Lines.ToList.ForEach(Sub(obj)
                                         If obj.Selected Then obj.Selected = False
                                     End Sub)
            Finally
                ' Placed in Finally so list events come back on and the change notice fires even
                ' if setting a line throws.
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try

        End Sub

        ''' <summary>
        ''' sourceList holds positions in Lines, not line ids; positions at or past Count are
        ''' ignored, so with 5 lines the list {1, 7} clears only the line at position 1.
        ''' </summary>
        Public Sub UnSelectLines(sourceList As List(Of Integer))

            Lines.RaiseListChangedEvents = False

            Try
                sourceList.ForEach(Sub(obj)
                                       ' Guards against positions beyond the end of the list, for
                                       ' example when the list shrank after a refresh.
                                       If Lines.Count > obj Then
                                           If Lines(obj).Selected Then Lines(obj).Selected = False
                                       End If
                                   End Sub)
            Finally
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try

        End Sub

        Public Sub SelectAllLines()

            Lines.RaiseListChangedEvents = False

            Try
                Lines.ToList.ForEach(Sub(obj)
                                         If Not obj.Selected Then obj.Selected = True
                                     End Sub)
            Finally
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try

        End Sub

        ''' <summary>
        ''' Mirrors UnSelectLines: positions at or past Lines.Count are skipped, and only lines not
        ''' yet selected are set, which avoids extra property changes.
        ''' </summary>
        Public Sub SelectLines(sourceList As List(Of Integer))

            Lines.RaiseListChangedEvents = False

            Try
                sourceList.ForEach(Sub(obj)
                                       If Lines.Count > obj Then
                                           If Not Lines(obj).Selected Then Lines(obj).Selected = True
                                       End If
                                   End Sub)
            Finally
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try

        End Sub

        ''' <summary>
        ''' Always True, so broken rules never block a save; CanGeneratePicks carries out its own
        ''' error-severity check instead.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidUser, _DefaultPickerProperty)
            ' Tied to both option flags, so changing either one re-checks the lines rather than
            ' this object.
            ValidationRules.AddRule(Of SalesOrderRelease)(AddressOf CheckRulesOnLines, _EnforceStopDeliveryProperty)
            ValidationRules.AddRule(Of SalesOrderRelease)(AddressOf CheckRulesOnLines, _FullyPickLinesOnlyProperty)

        End Sub

        ''' <summary>
        ''' Always returns True, so this rule never breaks on the parent; it exists for the side
        ''' effect of re-checking the lines.
        ''' </summary>
        Private Shared Function CheckRulesOnLines(target As SalesOrderRelease, e As Csla.Validation.RuleArgs) As Boolean

            If Not target.Lines Is Nothing Then target.Lines.CheckRules()
            Return True

        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
            'Prevent direct instantiation.
        End Sub

        Public Shared Function GetObject() As SalesOrderRelease

            ' Throws SecurityException before any data portal call when the user lacks access; the
            ' message names the Edit action and this type.
            If Not (CanAccess()) Then Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(SalesOrderRelease).Name))

            Return DataPortal.Fetch(Of SalesOrderRelease)()

        End Function

        ''' <summary>
        ''' Loads nothing; the lines arrive later through RefreshList.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()

        End Sub

        ''' <summary>
        ''' Runs inside a TransactionScope with a 600-second timeout, so the delete and the child
        ''' updates commit or roll back together.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' The same path serves insert and update, so a new object and a changed object are saved
        ''' the same way.
        ''' </summary>
        Private Sub DoInsertUpdate()

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    ' Runs before the children are saved, so the current user's existing batch
                    ' release rows are cleared before UpdateChildren writes.
                    cmd.CommandText = "[dr].[deleteSalesOrderLineBatchRelease]"

                    With cmd
                        ' Scopes the delete to the signed-in user's id, leaving other users'
                        ' releases untouched.
                        .Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                        .ExecuteNonQuery()
                    End With

                End Using

                ' Called inside the Using block so the children save while the company connection
                ' manager is still open.
                FieldManager.UpdateChildren()

            End Using

        End Sub

#End Region

#Region " ITransaction Implementation "

        Public Sub CheckLineRules() Implements Platform.Common.Transaction.IMaterials.CheckLineRules
        End Sub

        ''' <summary>
        ''' Along with the ITransaction members that follow, a no-op or a fixed default: Process
        ''' returns Nothing and IsProcessed is always False.
        ''' </summary>
        Public Sub DoProcess() Implements ITransaction.DoProcess
        End Sub

        Public Sub DoAfterProcess() Implements ITransaction.DoAfterProcess
        End Sub

        Public Sub DoCheckRulesWithLocking() Implements ITransaction.DoCheckRulesWithLocking
        End Sub

        Public Function Process() As ITransaction Implements ITransaction.Process
            Return Nothing
        End Function

        Public Function GetBatchNo() As Integer Implements ITransaction.GetBatchNo
            Return 0
        End Function

        Public Function ImportTransactionLayout() As System.Data.DataSet Implements ITransaction.ImportTransactionLayout
            Return Nothing
        End Function

        Public Function ImportTransactionLinesLayout() As System.Data.DataTable Implements ITransaction.ImportTransactionLinesLayout
            Return Nothing
        End Function

        Public Sub ImportTransaction(transaction As System.Data.DataSet) Implements ITransaction.ImportTransaction
        End Sub

        Public Sub ImportTransactionLines(transactionLines As System.Data.DataTable) Implements ITransaction.ImportTransactionLines
        End Sub

        Public Sub ClearNewLines() Implements ITransaction.ClearNewLines
        End Sub

        Public Sub LoadPropertyData(propertyInfo As Csla.Core.IPropertyInfo, newValue As Object) Implements ITransaction.LoadPropertyData
        End Sub

        Private Sub ITransaction_CheckRules(state As Validation.ValidationRuleState, propertyInfo As Csla.Core.IPropertyInfo) Implements ITransaction.CheckRules
        End Sub

        Public Function CanCreateTransactionFrom(transactionType As Enumerations.TransactionType) As Boolean Implements ITransaction.CanCreateTransactionFrom
            Return False
        End Function

        Private Shared ReadOnly _DefaultsProperty As PropertyInfo(Of DefaultManager) = RegisterProperty(Of DefaultManager)(Function(c) c.Defaults)

        Public ReadOnly Property Defaults As DefaultManager Implements ITransaction.Defaults
            Get
                ' Created on first read and stored in the field manager, so later reads return the
                ' same DefaultManager.
                If Not FieldManager.FieldExists(_DefaultsProperty) Then
                    LoadProperty(_DefaultsProperty, New DefaultManager)
                End If
                Return GetProperty(_DefaultsProperty)
            End Get
        End Property

        Public ReadOnly Property CanImportTransaction As Boolean Implements ITransaction.CanImportTransaction
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CanImportTransactionLines As Boolean Implements ITransaction.CanImportTransactionLines
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property TransactionId As Integer Implements ITransaction.TransactionId
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property AllowWriteAfterProcess As Boolean Implements ITransaction.AllowWriteAfterProcess
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property TransactionLines As IEnumerable(Of ITransactionLine) Implements ITransaction.Lines
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property BatchNo As Integer Implements ITransaction.BatchNo
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property SequenceNo As Integer Implements ITransaction.SequenceNo
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property TransactionType As Enumerations.TransactionType Implements ITransaction.TransactionType
            Get
                ' Always reports Journal, whatever the object holds.
                Return Enumerations.TransactionType.Journal
            End Get
        End Property

        Public ReadOnly Property TransactionReference As String Implements ITransaction.TransactionReference
            Get
                Return Nothing
            End Get
        End Property

        ReadOnly Property BaseCurrencyDetails As CurrencyDetailInfo Implements ITransaction.BaseCurrencyDetails
            Get
                Return Nothing
            End Get
        End Property

        ReadOnly Property GeneralLedgerPostings As IEnumerable(Of IPostGLTransactionLine) Implements ITransaction.GeneralLedgerPostings
            Get
                Return Nothing
            End Get
        End Property

        ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date) Implements ITransaction.TransactionDatesToCheck
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property JobLedgerPostings As IEnumerable(Of IPostJCTransactionLine) Implements ITransaction.JobLedgerPostings
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property DebtorLedgerPostings As IEnumerable(Of IPostDRTransactionLine) Implements ITransaction.DebtorLedgerPostings
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property CreditorLedgerPostings As IEnumerable(Of IPostCRTransactionLine) Implements ITransaction.CreditorLedgerPostings
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property BankPostings As IEnumerable(Of IPostBKTransactionLine) Implements ITransaction.BankPostings
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property FixedAssetLedgerPostings As IEnumerable(Of IPostFATransactionLine) Implements ITransaction.FixedAssetLedgerPostings
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property ServiceLedgerPostings As IEnumerable(Of IPostSVTransactionLine) Implements ITransaction.ServiceLedgerPostings
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property AllowsTracking() As Boolean Implements ITransaction.AllowsTracking
            Get
                Return False
            End Get
        End Property

        Public Property AutoGeneratedTransaction As Boolean Implements ITransaction.AutoGeneratedTransaction
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

        Public Property IsAutomatic As Boolean Implements ITransaction.IsAutomatic
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

        Public ReadOnly Property UseAutomaticNumbering As Boolean Implements ITransaction.UseAutomaticNumbering
            Get
                Return False
            End Get
        End Property

        Public Property TransactionNumber As String Implements ITransaction.TransactionNumber
            Get
                Return Nothing
            End Get
            Set(value As String)

            End Set
        End Property

        Private ReadOnly Property RuleState As Validation.ValidationRuleState Implements ITransaction.RuleState
            Get
                ' A fixed state, not one tracked as rules run.
                Return Validation.ValidationRuleState.PropertyHasChanged
            End Get
        End Property

        Public ReadOnly Property IsProcessed As Boolean Implements ITransaction.IsProcessed
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsProcessable As Boolean Implements ITransaction.IsProcessable
            Get
                ' Nothing converts to False for a Boolean, so this always reports not processable.
                Return Nothing
            End Get
        End Property
#End Region

#Region " IMaterials Implementation "
        Private ReadOnly Property IMaterials_Id As Integer Implements Platform.Common.Transaction.IMaterials.Id
            Get
                ' Nothing converts to 0 for an Integer; the public Id property returns 1, so the
                ' two Id members differ.
                Return Nothing
            End Get
        End Property

        ReadOnly Property Customer As Integer Implements Platform.Common.Transaction.IMaterials.Customer
            Get
                Return Nothing
            End Get
        End Property

        ReadOnly Property Reference As String Implements Platform.Common.Transaction.IMaterials.Reference
            Get
                Return Nothing
            End Get
        End Property

        ReadOnly Property TransactionDate As Date Implements Platform.Common.Transaction.IMaterials.TransactionDate
            Get
                ' Nothing gives the default Date value, not a real transaction date.
                Return Nothing
            End Get
        End Property

        Protected Shared ReadOnly _MaterialsProperty As PropertyInfo(Of ManufactureMaterialLineList) = RegisterProperty(Of ManufactureMaterialLineList)(Function(c) c.Materials)

        Public ReadOnly Property Materials As ManufactureMaterialLineList
            Get
                ' Created empty on first read, so the public Materials property never returns
                ' Nothing.
                If Not FieldManager.FieldExists(_MaterialsProperty) Then LoadProperty(_MaterialsProperty, New ManufactureMaterialLineList)
                Return ReadProperty(_MaterialsProperty)
            End Get
        End Property

        Private ReadOnly Property IMaterials_Materials As ManufactureMaterialLineList Implements Platform.Common.Transaction.IMaterials.Materials
            Get
                ' Callers going through IMaterials get Nothing here, while callers of the public
                ' Materials property get the lazily created list.
                Return Nothing
            End Get
        End Property
#End Region

    End Class

End Namespace
