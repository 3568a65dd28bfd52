' Builds a budget export table for one project, a project and its subprojects, or every active
' project. The caller sets the year, the filters and the project choice, then calls Save. Because
' the object is new, Save runs DataPortal_Insert, which fills the private table that GetBudgetData
' returns. It makes three database calls on one connection, in this order: project ids, the year's
' periods (which become columns), then the budget rows. The validation rules and CanWriteProperty
' keep Project and IncludeSubProjects cleared and locked while IncludeAllProjects is set.
Imports System.Data.SqlClient
Imports System.Security
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace GeneralLedger

    ''' <summary>
    ''' Only creation and insert are implemented; the insert builds the export rather than storing
    ''' anything.
    ''' </summary>
    <Serializable()>
    Public Class ProjectBudgetExportWizard
        Inherits CalvefenBusinessBase(Of ProjectBudgetExportWizard)
        Implements IBudgetExportWizard

#Region " Business Methods "

#Region " Properties "


        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Id is never loaded in this class, so it keeps the default value of zero.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Id)

        Public Property FileName As String Implements IBudgetExportWizard.FileName
            Get
                Return GetProperty(_FileNameProperty)
            End Get
            Set
                SetProperty(_FileNameProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _FileNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.FileName)

        Public Property ExportDataSource As ExportData
            Get
                Return GetProperty(_ExportDataSourceProperty)
            End Get
            Set(value As ExportData)
                SetProperty(_ExportDataSourceProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ExportDataSourceProperty As PropertyInfo(Of ExportData) = RegisterProperty(Of ExportData)(Function(x) x.ExportDataSource)

        Private Shared ReadOnly _TargetYearProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.TargetYear)
        <Required()> _
        Public Property TargetYear As Integer
            Get
                Return GetProperty(_TargetYearProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TargetYearProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Segment and filter strings start at "-2" in DataPortal_Create and are each sent to the
        ''' procedure through AddTableParameter.
        ''' </summary>
        Private Shared ReadOnly _Segment1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Segment1)
        <ReportRequired>
        Public Property Segment1 As String
            Get
                Return GetProperty(_Segment1Property)
            End Get
            Set(value As String)
                SetProperty(_Segment1Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Segment2)
        <ReportRequired>
        Public Property Segment2 As String
            Get
                Return GetProperty(_Segment2Property)
            End Get
            Set(value As String)
                SetProperty(_Segment2Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment3Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Segment3)
        <ReportRequired>
        Public Property Segment3 As String
            Get
                Return GetProperty(_Segment3Property)
            End Get
            Set(value As String)
                SetProperty(_Segment3Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment4Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Segment4)
        <ReportRequired>
        Public Property Segment4 As String
            Get
                Return GetProperty(_Segment4Property)
            End Get
            Set(value As String)
                SetProperty(_Segment4Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment5Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Segment5)
        <ReportRequired>
        Public Property Segment5 As String
            Get
                Return GetProperty(_Segment5Property)
            End Get
            Set(value As String)
                SetProperty(_Segment5Property, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.SortCode)
        <ReportRequired>
        Public Property SortCode As String
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
            Set(value As String)
                SetProperty(_SortCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.AccountType)
        <ReportRequired>
        Public Property AccountType As String
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
            Set(value As String)
                SetProperty(_AccountTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True at creation. It is only stored here and does not affect how the export
        ''' is built.
        ''' </summary>
        Public Property OpenFileAfterCreation As Boolean Implements IBudgetExportWizard.OpenFileAfterCreation
            Get
                Return GetProperty(_OpenFileAfterCreationProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_OpenFileAfterCreationProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _OpenFileAfterCreationProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.OpenFileAfterCreation)

        ''' <summary>
        ''' Project key. It is ignored when IncludeAllProjects is set, in which case the rules force
        ''' it to -1.
        ''' </summary>
        Public Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Project)

        ''' <summary>
        ''' When set, the project list comes from the hierarchy function rooted at Project instead
        ''' of from Project alone.
        ''' </summary>
        Public Property IncludeSubProjects As Boolean
            Get
                Return GetProperty(_IncludeSubProjectsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeSubProjectsProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.IncludeSubProjects)

        Public Property IncludeAllProjects As Boolean
            Get
                Return GetProperty(_IncludeAllProjectsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeAllProjectsProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _IncludeAllProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.IncludeAllProjects)

        ''' <summary>
        ''' Get a table that holds the output of the export
        ''' </summary>
        Public Function GetBudgetData() As DataTable Implements IBudgetExportWizard.GetBudgetData
            ' Holds Nothing until DataPortal_Insert has run, so it is only populated on the object
            ' returned by Save.
            Return _data
        End Function

        ''' <summary>
        ''' Per-property authorisation is skipped. Access is checked only by CanAccess in Save and
        ''' GetObject.
        ''' </summary>
        Protected Overrides ReadOnly Property BypassSecurityChecks As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' CanAccess is checked before the data portal call, so an unauthorised user gets a
        ''' SecurityException and no query runs.
        ''' </summary>
        Public Overrides Function Save() As ProjectBudgetExportWizard
            If Not CanAccess() Then Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Process", GetType(ProjectBudgetExportWizard).Name))

            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' Lets interface callers save without knowing the concrete type, and returns the object
        ''' Save produces.
        ''' </summary>
        Private Function BudgetExportWizardSave() As IBudgetExportWizard Implements IBudgetExportWizard.Save
            Return Save()
        End Function

        ''' <summary>
        ''' With IncludeAllProjects set, Project and IncludeSubProjects become read-only, so a UI
        ''' cannot set a project that the insert would ignore.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If Me.IncludeAllProjects Then
                If propertyName.Equals(_IncludeSubProjectsProperty.Name) OrElse propertyName.Equals(_ProjectProperty.Name) Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The order of these rules does not matter. The all-projects rule writes its values
            ' with LoadProperty, which does not rerun rules, and ProjectRequired exits early when
            ' IncludeAllProjects is set.
            ValidationRules.AddRule(Of ProjectBudgetExportWizard)(AddressOf CheckIncludeAllProjects, _IncludeAllProjectsProperty)
            ValidationRules.AddRule(Of ProjectBudgetExportWizard)(AddressOf ProjectRequired, _ProjectProperty)

            ' Changing IncludeAllProjects reruns the rules for Project. For example, clearing the
            ' flag while Project is still -1 immediately breaks ProjectRequired.
            ValidationRules.AddDependentProperty(_IncludeAllProjectsProperty, _ProjectProperty)
        End Sub

        ''' <summary>
        ''' Never breaks. It only resets the dependent values (Project to -1, IncludeSubProjects to
        ''' False) whenever the flag is on.
        ''' </summary>
        Private Shared Function CheckIncludeAllProjects(target As ProjectBudgetExportWizard, e As Csla.Validation.RuleArgs) As Boolean
            If target.IncludeAllProjects Then
                target.LoadProperty(_ProjectProperty, -1)
                target.LoadProperty(_IncludeSubProjectsProperty, False)
            End If
            Return True
        End Function

        ''' <summary>
        ''' For example, with IncludeAllProjects off and Project = 0, the rule fails with
        ''' "&lt;friendly name&gt; requires a value". A positive key is then passed on to
        ''' CommonRules.ValidProject.
        ''' </summary>
        Private Shared Function ProjectRequired(target As ProjectBudgetExportWizard, e As Csla.Validation.RuleArgs) As Boolean
            If target.IncludeAllProjects Then Return True

            If target.Project <= 0 Then
                e.Description = $"{e.PropertyName.ToFriendlyName()} requires a value"
                Return False
            End If

            Return CommonRules.ValidProject(target, e)
        End Function

#End Region

#End Region

#Region " Factory Methods "

#Region " Enums "

        Enum ExportData
            AllZero = 0
            FinancialBudget = 1
        End Enum

#End Region

        ''' <summary>
        ''' Private, so instances can only come from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
            ' Force use of Factory Methods
        End Sub

        ''' <summary>
        ''' Checks access before creation and always returns a new object, so a later Save goes to
        ''' DataPortal_Insert.
        ''' </summary>
        Public Shared Shadows Function GetObject() As ProjectBudgetExportWizard
            If Not CanAccess() Then Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(ProjectBudgetExportWizard).Name))

            Return DataPortal.Create(Of ProjectBudgetExportWizard)()
        End Function

        ''' <summary>
        ''' These values are set with LoadProperty before the base create, so filling the defaults
        ''' does not trigger validation or mark properties as changed by the user.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_SortCodeProperty, "-2")
            LoadProperty(_AccountTypeProperty, "-2")
            LoadProperty(_Segment1Property, "-2")
            LoadProperty(_Segment2Property, "-2")
            LoadProperty(_Segment3Property, "-2")
            LoadProperty(_Segment4Property, "-2")
            LoadProperty(_Segment5Property, "-2")
            LoadProperty(_OpenFileAfterCreationProperty, True)
            LoadProperty(_ExportDataSourceProperty, ExportData.AllZero)
            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of ProjectBudgetExportWizard, Integer))
            Throw New NotImplementedException
        End Sub

#End Region

#Region " Data Access Methods "

        ' The Data Retrieved from the Proc
        Dim _data As DataTable = Nothing

        ''' <summary>
        ''' RunLocal keeps the work in the calling process. Manual transaction mode means no
        ''' transaction is opened around these reads.
        ''' </summary>
        <TransactionalAttribute(TransactionalTypes.Manual), RunLocal()>
        Protected Overrides Sub DataPortal_Insert()
            ' Create the Budget Listing
            Dim _rowCount As Integer = 0

            ' Load the data requred to populate the table
            _data = New DataTable
            ' The first four columns are fixed. The period columns are appended after them at
            ' index 4 onward, which the fill loop below relies on.
            _data.TableName = "Budget"
            _data.Columns.Add("ProjectCode", GetType(String))
            _data.Columns.Add("Code", GetType(String))
            _data.Columns.Add("Description", GetType(String))
            _data.Columns.Add("AccountType", GetType(String))

            ' Load the projects that we need to return the data for
            Dim _projects As List(Of Integer) = New List(Of Integer)
            ' One connection is reused for all three commands. Each reader is disposed before the
            ' next command runs.
            Using mgr = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = mgr.Connection.CreateCommand()
                    ' The extended timeout is applied only to this project query. The other two
                    ' commands keep the connection's default timeout.
                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut

                    ' There are three ways to choose projects: every active project; active
                    ' projects returned by the hierarchy function for @ProjectID with a NULL
                    ' second argument; or the chosen project only if it is active. In each case
                    ' the result is a single ProjectId column.
                    If IncludeAllProjects Then
                        cmd.CommandText = String.Format("SELECT {0} " & vbCrLf &
                                                        "                                  FROM {1} " & vbCrLf &
                                                        "                                 WHERE {2} = @IsActive",
                                                        "ProjectId", "[gl].[Project]", "IsActive")
                    ElseIf IncludeSubProjects Then
                        ' Project list must consist of subprojects
                        cmd.CommandText = String.Format("SELECT P.{0} " & vbCrLf &
                                                        "                                  FROM {1}(@ProjectID,@NullValue) PH " & vbCrLf &
                                                        "                                 INNER JOIN {2} P " & vbCrLf &
                                                        "                                    ON PH.{3} = P.{4}" & vbCrLf &
                                                        "                                 WHERE P.{5} = @IsActive",
                                                        "ProjectId", "[gl].[ProjectHierarchy]", "[gl].[Project]", "ProjectId", "ProjectId", "IsActive")
                    Else
                        ' Just the select project 
                        cmd.CommandText = String.Format("SELECT {0} " & vbCrLf &
                                                        "                                  FROM {1} " & vbCrLf &
                                                        "                                 WHERE {2} = @ProjectID" & vbCrLf &
                                                        "                                   AND {3} = @IsActive",
                                                        "ProjectId", "[gl].[Project]", "ProjectId", "IsActive")

                    End If
                    ' Parameters are added only for the query that uses them. @ProjectID is
                    ' skipped for all projects, and @NullValue is added only for the hierarchy
                    ' query.
                    If Not IncludeAllProjects Then cmd.Parameters.AddWithValue("@ProjectID", Project)
                    If IncludeSubProjects Then cmd.Parameters.AddWithValue("@NullValue", DBNull.Value)
                    cmd.Parameters.AddWithValue("@IsActive", True)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        Do While dr.Read

                            _projects.Add(dr.GetInteger("ProjectId"))

                        Loop

                    End Using

                End Using

                'Get the periods
                Using cmd As SqlCommand = mgr.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' Periods are ordered by PeriodId, which sets the left-to-right order of the
                    ' value columns.
                    cmd.CommandText = String.Format("SELECT {0} FROM {1} WHERE {2} = @YearId ORDER BY {3} ASC", "Description", "[gl].[Period]", "YearId", "PeriodId")
                    cmd.Parameters.AddWithValue("@YearId", TargetYear)

                    'Loop through the periods to build the dataset
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read

                            'Add a column to the dataset for each period
                            _data.Columns.Add(dr.GetString("Description"), GetType(Decimal))
                            ' Despite its name, this counts periods (value columns), not data
                            ' rows. For example, a year with 12 periods gives 12.
                            _rowCount += 1

                        Loop
                    End Using
                End Using

                'Get the Budget
                Using cmd As SqlCommand = mgr.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[getAccountBudgets]"
                    cmd.Parameters.AddWithValue("@YearId", Me.TargetYear)
                    ' For example, ExportData.FinancialBudget is sent as 1.
                    cmd.Parameters.AddWithValue("@ExportData", Convert.ToInt32(ExportDataSource))
                    cmd.Parameters.AddTableParameter("@SortCode", Me.SortCode)
                    cmd.Parameters.AddTableParameter("@AccountType", Me.AccountType)
                    cmd.Parameters.AddTableParameter("@Segment1", Segment1)
                    cmd.Parameters.AddTableParameter("@Segment2", Segment2)
                    cmd.Parameters.AddTableParameter("@Segment3", Segment3)
                    cmd.Parameters.AddTableParameter("@Segment4", Segment4)
                    cmd.Parameters.AddTableParameter("@Segment5", Segment5)
                    ' The collected project ids are passed as a table parameter. If no project
                    ' matched, the list is empty.
                    cmd.Parameters.AddTableParameter("@Project", _projects)


                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        Do While dr.Read

                            ' Each output row represents one account line. Its values come from
                            ' _rowCount consecutive reader rows, so the procedure's rows must
                            ' arrive grouped per account, with one row per period in period order.
                            Dim newRow As DataRow = _data.NewRow
                            newRow.Item("ProjectCode") = dr.GetString("ProjectCode")
                            newRow.Item("Code") = dr.GetString("AccountCode")
                            newRow.Item("Description") = dr.GetString("AccountDescription")
                            newRow.Item("AccountType") = dr.GetString("AccountType")


                            ' With 12 periods, n runs from 1 to 12 and fills columns 4 to 15 from
                            ' BudgetValue. Read advances the reader after each column except the
                            ' last; the outer loop's Read then moves to the next account.
                            For n As Integer = 1 To _rowCount

                                If n <= _rowCount Then
                                    newRow.Item(3 + n) = dr.GetDecimal("BudgetValue")
                                    If n <> _rowCount Then dr.Read()
                                End If
                            Next

                            ' The header fields come from the first reader row of each group. The
                            ' later rows in the group supply only BudgetValue.
                            _data.Rows.Add(newRow)

                        Loop

                    End Using

                End Using

            End Using

        End Sub

        <TransactionalAttribute(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            ' Updates are not supported, so a wizard object is saved only once, as a new object.
            Throw New NotImplementedException
        End Sub

        <TransactionalAttribute(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of ProjectBudgetExportWizard, Integer))
            Throw New NotImplementedException
        End Sub

#End Region

    End Class

End Namespace
