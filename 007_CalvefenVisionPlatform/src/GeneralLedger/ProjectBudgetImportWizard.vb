' Imports a budget table, shaped like the export's output, into the target year's budgets. The
' caller supplies the year and a DataTable, then calls Save, which runs DataPortal_Insert inside a
' transaction scope. That method counts the year's periods, checks the table's shape, and expands
' each source row into one row per period. Project codes are resolved through ProjectInfoList. All
' the expanded rows are sent in a single stored procedure call, and a ProgressChanged event is
' raised after each source row.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Serialization
Imports Calvefen.Vision.Platform.Validation

Namespace GeneralLedger
    <Serializable()>
    Public Class ProjectBudgetImportWizard
        Inherits CalvefenBusinessBase(Of ProjectBudgetImportWizard)
        Implements IBudgetImportWizard
        Implements ILockableObject

#Region " Business Methods "

#Region " Properties "

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Id)

        Public Property FileName As String Implements IBudgetImportWizard.FileName
            Get
                Return GetProperty(_FileNameProperty)
            End Get
            Set
                SetProperty(_FileNameProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _FileNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.FileName)

        <Required()>
        Public Property TargetYear As Integer
            Get
                Return GetProperty(_TargetYearProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TargetYearProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _TargetYearProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.TargetYear)

        ''' <summary>
        ''' Expected layout: ProjectCode, Code, Description and AccountType, followed by exactly one
        ''' value column per period of TargetYear.
        ''' </summary>
        Public Property BudgetDataToImport As DataTable Implements IBudgetImportWizard.BudgetDataToImport
            Get
                Return GetProperty(_BudgetDataToImportProperty)
            End Get
            Set
                SetProperty(_BudgetDataToImportProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _BudgetDataToImportProperty As PropertyInfo(Of DataTable) = RegisterProperty(Of DataTable)(Function(x) x.BudgetDataToImport)

        ''' <summary>
        ''' Occurs while data is being imported. Reports on progress.
        ''' </summary>
        Public Event ProgressChanged As IBudgetImportWizard.ProgressChangedEventHandler Implements IBudgetImportWizard.ProgressChanged

        Protected Overrides ReadOnly Property BypassSecurityChecks As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Access is checked before the data portal runs. Otherwise a SecurityException is thrown
        ''' and nothing is imported.
        ''' </summary>
        Public Overrides Function Save() As ProjectBudgetImportWizard
            If Not CanAccess() Then
                Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Process", GetType(ProjectBudgetImportWizard).Name))
            End If

            Return MyBase.Save
        End Function

        Private Function BudgetImportWizardSave() As IBudgetImportWizard Implements IBudgetImportWizard.Save
            Return Save()
        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The only registered rule is a file-existence check on FileName. TargetYear and the
            ' table are checked only when the insert runs.
            ValidationRules.AddRule(AddressOf CommonRules.FileExists, _FileNameProperty)

        End Sub

#End Region

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Force use of Factory Methods
        End Sub

        Public Shared Shadows Function GetObject() As ProjectBudgetImportWizard
            If Not CanAccess() Then
                Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(ProjectBudgetImportWizard).Name))
            End If

            Return DataPortal.Create(Of ProjectBudgetImportWizard)()
        End Function

        Protected Overrides Sub DataPortal_Create()
            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of ProjectBudgetImportWizard, Integer))
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' The transaction scope has a 600-second timeout. Any exception before or during the merge
        ''' call leaves nothing committed.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Protected Overrides Sub DataPortal_Insert()
            ' Check the number of periods.
            Dim validPeriods As Integer = 0

            ' What is the earliest period identifier
            Dim firstPeriodId As Integer? = Nothing


            ' The project list is loaded once, outside the loops, and every ProjectCode is looked
            ' up in it.
            Dim gblProjects As ProjectInfoList = ProjectInfoList.GetList
            Using mgr = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                'Get the periods
                Using cmd As SqlCommand = mgr.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0} FROM {1} WHERE {2} = @YearId ORDER BY {3} ASC",
                                                    "PeriodId",
                                                    "[gl].[Period]",
                                                    "YearId",
                                                    "PeriodId")
                    cmd.Parameters.AddWithValue("@YearId", Me.TargetYear)

                    'Loop through the periods to build the dataset
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Only the first PeriodId is kept. Later period ids are derived by offset,
                        ' so the year's PeriodIds are taken to be consecutive.
                        Do While dr.Read
                            If Not firstPeriodId.HasValue Then
                                firstPeriodId = dr.GetInteger("PeriodId")
                            End If
                            validPeriods += 1
                        Loop
                    End Using
                End Using

                ' Verify the Column count is consistent.
                If validPeriods < Me.BudgetDataToImport.Columns.Count - 4 Then
                    Throw New InvalidDataException("There are too many columns present in the source file.")
                ElseIf validPeriods > Me.BudgetDataToImport.Columns.Count - 4 Then
                    Throw New InvalidDataException("There are not enough columns present in the source file.")
                End If

                ' Verify the Column Names
                If Me.BudgetDataToImport.Columns(0).ColumnName <> "ProjectCode" OrElse Me.BudgetDataToImport.Columns(1).ColumnName <> "Code" _
                OrElse Me.BudgetDataToImport.Columns(2).ColumnName <> "Description" OrElse Me.BudgetDataToImport.Columns(3).ColumnName <> "AccountType" Then

                    Throw New InvalidDataException("One of the primary columns is missing.")
                End If

                Dim _dataRowCount As Integer = 0

                ' Create the Datatable to hold the budget data
                Dim _budgetData As DataTable = New DataTable()
                ' Five columns in this order, used as the table-valued @BudgetData sent to the
                ' merge procedure.
                _budgetData.Columns.Add("PeriodId", GetType(Integer))
                _budgetData.Columns.Add("ProjectId", GetType(Integer))
                _budgetData.Columns.Add("AccountCode", GetType(String))
                _budgetData.Columns.Add("BudgetValue", GetType(Decimal))
                _budgetData.Columns.Add("BudgetTypeId", GetType(Integer))

                ' Build up the Datatable
                For Each _dataRow As DataRow In Me.BudgetDataToImport.Rows

                    _dataRowCount += 1

                    ' Columns 4 to validPeriods+3 are the period values. For example, with
                    ' firstPeriodId 25, column 6 maps to period 27.
                    For n As Integer = 4 To validPeriods + 3

                        Dim currentPeriodId As Integer = firstPeriodId.Value + n - 4


                        ' The lookup is an exact code match and is repeated for every period
                        ' column, although the code is the same for the whole row.
                        Dim projectId As Integer? = gblProjects.FirstOrDefault(Function(obj) obj.Code = Convert.ToString(_dataRow("ProjectCode")))?.Id

                        If Not projectId.HasValue Then
                            ' An empty or blank code gives "Project Code is empty". An unknown
                            ' code gives "Project Code <code> does not exist". Either one stops
                            ' the whole import.
                            Throw New InvalidDataException(
                                $"Project Code {If(String.IsNullOrWhiteSpace(Convert.ToString(_dataRow("ProjectCode"))), "is empty", $"{Convert.ToString(_dataRow("ProjectCode"))} does not exist")}")
                        End If

                        ' Convert.ToDecimal throws on a DBNull cell, so every period value must be
                        ' filled in. BudgetTypeId is always 1.
                        _budgetData.Rows.Add(currentPeriodId,
                                             projectId,
                                             _dataRow("Code"),
                                             Convert.ToDecimal(_dataRow(n)),
                                             Convert.ToInt32(1))

                    Next

                    ' Advise the list of progress.
                    RaiseEvent ProgressChanged(Me, New ProgressChangedEventArgs(_dataRowCount, Me.BudgetDataToImport.Rows.Count))
                Next

                ' Save the budget.
                Using cmd As SqlCommand = mgr.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[mergeAccountBudget]"
                    ' All expanded rows go to the merge procedure in a single call, inside the
                    ' same transaction scope.
                    cmd.Parameters.AddWithValue("@BudgetData", _budgetData)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                    cmd.ExecuteNonQuery()
                End Using
            End Using

        End Sub

        <TransactionalAttribute(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            Throw New NotImplementedException
        End Sub

        <TransactionalAttribute(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of ProjectBudgetImportWizard, Integer))
            Throw New NotImplementedException
        End Sub

#End Region

        Private ReadOnly Property Description As String Implements ILockableObject.Description
            Get
                Return "Project Budget Import Wizard"
            End Get
        End Property

        ''' <summary>
        ''' Returns 1 for every instance, so all import wizards present the same lock id.
        ''' </summary>
        Private ReadOnly Property LockableId As Integer Implements ILockableObject.Id
            Get
                Return 1
            End Get
        End Property
    End Class
End Namespace
