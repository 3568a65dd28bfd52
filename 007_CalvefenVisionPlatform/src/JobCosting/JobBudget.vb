Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception

Namespace JobCosting

    ''' <summary>
    ''' Represents the budget of a job
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JobBudget
        Inherits CalvefenGeneralBusinessBase(Of JobBudget)
        Implements ILockableObject
#Region "Properties"
        ''' <summary>
        ''' Unique identifier of this job budget
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Code of this job
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the job description
        ''' </summary>
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets any extended description for the job
        ''' </summary>
        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Public ReadOnly Property ExtendedDescription As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Indicates whether the budget is active or not
        ''' </summary>
        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        Public ReadOnly Property IsActive As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Identifier of the customer for this job
        ''' </summary>
        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Customer)
        Public ReadOnly Property Customer As Integer
            Get
                Return GetProperty(_CustomerProperty)
            End Get
        End Property

        ''' <summary>
        ''' The current status of this job
        ''' </summary>
        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Status)
        Public ReadOnly Property Status As Integer
            Get
                Return GetProperty(_StatusProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unique identifier of the sort code of this particular job
        ''' </summary>
        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortCode)
        Public ReadOnly Property SortCode As Integer
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the priority of a job
        ''' </summary>
        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)
        Public ReadOnly Property Priority As Integer
            Get
                Return GetProperty(_PriorityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Indicates whether the job is classed as an advanced job
        ''' </summary>
        Private Shared ReadOnly _AdvancedJobProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AdvancedJob)
        Public ReadOnly Property AdvancedJob As Boolean
            Get
                Return GetProperty(_AdvancedJobProperty)
            End Get
        End Property

        ''' <summary>
        ''' For non-advanced jobs, holds the associated project identifier
        ''' </summary>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Public ReadOnly Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the job start date
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.StartDate)
        Public ReadOnly Property StartDate As Nullable(Of DateTime)
            Get
                Return GetProperty(_StartDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the job target completion date
        ''' </summary>
        Private Shared ReadOnly _TargetCompletionDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.TargetCompletionDate)
        Public ReadOnly Property TargetCompletionDate As Nullable(Of DateTime)
            Get
                Return GetProperty(_TargetCompletionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the labour mark up percentage to use when invoicing customers
        ''' </summary>
        Private Shared ReadOnly _LabourMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LabourMarkUp)
        Public ReadOnly Property LabourMarkUp As Decimal
            Get
                Return GetProperty(_LabourMarkUpProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the material mark up percentage to use when invoicing customers
        ''' </summary>
        Private Shared ReadOnly _MaterialMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MaterialMarkUp)
        Public ReadOnly Property MaterialMarkUp As Decimal
            Get
                Return GetProperty(_MaterialMarkUpProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the purchases mark up percentage to use when invoicing customers
        ''' </summary>
        Private Shared ReadOnly _PurchasesMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PurchasesMarkUp)
        Public ReadOnly Property PurchasesMarkUp As Decimal
            Get
                Return GetProperty(_PurchasesMarkUpProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the sub contract mark up percentage to use when invoicing customers
        ''' </summary>
        Private Shared ReadOnly _SubContractMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SubContractMarkUp)
        Public ReadOnly Property SubContractMarkUp As Decimal
            Get
                Return GetProperty(_SubContractMarkUpProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the equipment mark up percentage to use when invoicing customers
        ''' </summary>
        Private Shared ReadOnly _EquipmentMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.EquipmentMarkUp)
        Public ReadOnly Property EquipmentMarkUp As Decimal
            Get
                Return GetProperty(_EquipmentMarkUpProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the contract value of the job
        ''' </summary>
        Private Shared ReadOnly _ContractValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ContractValue)
        Public ReadOnly Property ContractValue As Decimal
            Get
                Return GetProperty(_ContractValueProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds how a customer should be invoiced
        ''' </summary>
        Private Shared ReadOnly _JobInvoicingMethodProperty As PropertyInfo(Of JobInvoicingMethod) = RegisterProperty(Of JobInvoicingMethod)(Function(c) c.JobInvoicingMethod)
        Public ReadOnly Property JobInvoicingMethod As JobInvoicingMethod
            Get
                Return GetProperty(_JobInvoicingMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' All job budget lines belonging to this budget
        ''' </summary>
        Private Shared ReadOnly _LinesProperty As PropertyInfo(Of JobBudgetLineList) = RegisterProperty(Of JobBudgetLineList)(Function(c) c.Lines)
        Public ReadOnly Property Lines As JobBudgetLineList
            Get
                Return GetProperty(_LinesProperty)
            End Get
        End Property

#End Region

#Region "Child Object Events"
        ''' <summary>
        ''' Marks the lines as changed when a child object changes
        ''' </summary>
        ''' <param name="e">Details of the changed child</param>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            ' Let the base class handle the event first, then mark Lines as changed.
            MyBase.OnChildChanged(e)

            ' Both list-level changes, such as a line being added or removed, and edits inside a
            ' single line are caught. Either one marks the budget as changed, so its rules run and
            ' it can be saved.
            If TypeOf e.ChildObject Is JobBudgetLineList OrElse TypeOf e.ChildObject Is JobBudgetLine Then
                PropertyHasChanged(_LinesProperty.Name)
            End If
        End Sub
#End Region

#Region "Overrides"

        ''' <summary>
        ''' Determines whether a property can be written
        ''' </summary>
        ''' <param name="propertyName">Name of the property</param>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Adds business rules
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

        End Sub

#End Region

#Region "Import"

        ''' <summary>
        ''' Imports transaction lines for this budget
        ''' </summary>
        ''' <param name="lines">The datatable containing the transaction lines</param>
        ''' <remarks>Datatable should contain; Stage, CostCentre, Cost, Revenue</remarks>
        Public Function ImportTransactionLines(lines As DataTable) As Boolean
            'Get job
            Dim job = DetailInfoCache.GetCache().GetObject(Of JobDetailInfo)(Id)

            ' Validation runs before events are suppressed and before the Try, so a missing column
            ' throws without touching the lines or their event settings.
            ValidateDataTable(lines, job)

            ' suppress list change events during import. Fire a single list changed event 
            ' at the conclusion of the process
            Me.Lines.RaiseListChangedEvents = False

            ' add an error column to record lines in error, or reuse the one a table of failed
            ' rows already has. Because the column is added after validation, a table that fails
            ' validation comes back unchanged.
            Dim col As DataColumn = lines.Columns("Error")
            If col Is Nothing Then
                col = New DataColumn("Error", GetType(String))
                lines.Columns.Add(col)
            End If

            ' Only failed rows advance the index, because removing a successful row shifts the
            ' next one down into the same position. For example, with rows A, B and C, where A
            ' imports and B fails: A is removed at index 0, B moves to index 0 and gets its error
            ' there, the index becomes 1, and C is then read at index 1. Any row left in the table
            ' when the loop ends is one that failed.
            Dim lineIndex As Integer = 0

            ' The Finally block runs whether the loop completes or the reader throws. Lines
            ' imported before a failure stay in the list and are still committed.
            Try
                Using reader = New ExtendedSafeDataReader(lines.CreateDataReader)
                    Do While reader.Read
                        Try

                            ' attempt to import this record
                            Me.Lines.ImportTransactionLine(reader, job)

                            ' success, this line can be removed from the datatable, its committed 
                            ' to the transaction collection
                            lines.Rows.RemoveAt(lineIndex)

                        Catch ex As System.Exception
                            ' record in error, update the error column and keep the line, so the 
                            ' calling code is returned any rows that could not be accepted
                            lines.Rows(lineIndex).Item(col) = String.Format("{0}", ex.Message)
                            ' Only a failed row moves the index on. A successful row was removed,
                            ' so the row after it now sits at this same index.
                            lineIndex += 1
                        End Try
                    Loop
                End Using
            Finally
                ' re-enable events
                Me.Lines.RaiseListChangedEvents = True

                ' call the line rules, they will not 
                ' have been fired for all the imports so requires a slight manual jolt
                CheckRules(_LinesProperty)

                ' Commits the edit level so the imported lines are kept as the current state, and
                ' are not lost by a later cancel of the edit.
                ApplyEdit()
            End Try

            ' Always True. Callers learn about failures only from the rows left in the table with
            ' their Error column filled in.
            Return True
        End Function

        ''' <summary>
        ''' Validates the provided datatable has the required columns
        ''' </summary>
        ''' <param name="lines">Datatable to validate</param>
        ''' <param name="job">The job the lines are imported for</param>
        Private Sub ValidateDataTable(lines As DataTable, job As JobDetailInfo)
            ' Stage and CostCentre are required only when the job has stages or cost centres. Cost
            ' and Revenue are always required.
            Dim cols As DataColumnCollection = lines.Columns

            ' Each missing name is appended with a trailing comma, and the last comma is cut off
            ' before the error is raised. For example, "Cost,Revenue," becomes "Cost,Revenue".
            Dim missing As String = ""
            'Check if we need stage in import
            If job.Stages.Any AndAlso Not cols.Contains("Stage") Then
                missing = String.Format("{0}Stage,", missing)
            End If
            'Check if we need cost centre in import
            If job.CostCentres.Any AndAlso Not cols.Contains("CostCentre") Then
                missing = String.Format("{0}CostCentre,", missing)
            End If

            If Not cols.Contains("Cost") Then
                missing = String.Format("{0}Cost,", missing)
            End If
            If Not cols.Contains("Revenue") Then
                missing = String.Format("{0}Revenue,", missing)
            End If
            ' Every missing column is reported in one exception rather than stopping at the first
            ' one found.
            If Not String.IsNullOrWhiteSpace(missing) Then
                Throw New System.Exception(String.Format("Error in import file. The following column(s) could not be found : {0}", missing.Substring(0, missing.Length - 1)))
            End If
        End Sub

#End Region

#Region "Export"

        ''' <summary>
        ''' Gets a datatable holding the data that can be exported from the grid. In the same format as the import layout
        ''' </summary>
        Public Function GetExportData() As DataTable
            Dim dt As DataTable = ImportLinesLayout()

            For Each line In Me.Lines
                ' The values are passed by position, so their order must match the column order in
                ' ImportLinesLayout. An exported table can then be imported again.
                dt.Rows.Add(line.StageCode, line.CostCentreCode, line.Cost, line.Revenue)
            Next

            Return dt
        End Function

        ''' <summary>
        ''' Template for importing lines
        ''' </summary>
        Public Function ImportLinesLayout() As DataTable
            ' The column names here are the ones ValidateDataTable checks for. Renaming one here
            ' means changing it there as well.
            Dim line_template As New DataTable

            With line_template.Columns
                .Add("Stage", GetType(String))
                .Add("CostCentre", GetType(String))
                .Add("Cost", GetType(Decimal))
                .Add("Revenue", GetType(Decimal))
            End With

            Return line_template
        End Function

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Prevents the construction of an instance
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
            ' Disable IEditableObject Logic inherent to datagridview
            Me.DisableIEditableObject = True
        End Sub

#End Region

#Region "DataAccess"

#Region "Fetch"

        ''' <summary>
        ''' Fetches a job budget from database
        ''' </summary>
        ''' <param name="criteria">The id of the job to get</param>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of JobBudget, Integer))
            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[getJobBudget]"
                    cmd.Parameters.AddWithValue("@JobId", criteria.Value)

                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Only the first row of the first result set is read as the job header.
                        ' Finding no row means the job does not exist.
                        If reader.Read Then

                            LoadProperty(_IdProperty, reader.GetInteger("JobId"))
                            LoadProperty(_CodeProperty, reader.GetString("Code"))
                            LoadProperty(_DescriptionProperty, reader.GetString("Description"))
                            LoadProperty(_ExtendedDescriptionProperty, reader.GetString("ExtendedDescription"))
                            LoadProperty(_SortCodeProperty, reader.GetInteger("SortCodeId"))
                            LoadProperty(_IsActiveProperty, reader.GetBoolean("IsActive"))
                            LoadProperty(_CustomerProperty, reader.GetInteger("CustomerId"))
                            LoadProperty(_PriorityProperty, reader.GetInteger("PriorityId"))
                            LoadProperty(_StatusProperty, reader.GetInteger("StatusId"))
                            LoadProperty(_AdvancedJobProperty, reader.GetBoolean("AdvancedJob"))
                            LoadProperty(_ProjectProperty, reader.GetInteger("ProjectId"))
                            LoadProperty(_StartDateProperty, reader.GetNullableDateTime("StartDate"))
                            LoadProperty(_TargetCompletionDateProperty, reader.GetNullableDateTime("TargetCompletionDate"))
                            LoadProperty(_LabourMarkUpProperty, reader.GetDecimal("LabourMarkUp"))
                            LoadProperty(_MaterialMarkUpProperty, reader.GetDecimal("MaterialMarkUp"))
                            ' The column is named "PurchaseMarkUp", which differs from the
                            ' property name.
                            LoadProperty(_PurchasesMarkUpProperty, reader.GetDecimal("PurchaseMarkUp"))
                            LoadProperty(_SubContractMarkUpProperty, reader.GetDecimal("SubContractMarkUp"))
                            LoadProperty(_EquipmentMarkUpProperty, reader.GetDecimal("EquipmentMarkUp"))
                            LoadProperty(_ContractValueProperty, reader.GetDecimal("ContractValue"))
                            LoadProperty(_JobInvoicingMethodProperty, reader.GetEnum(Of JobInvoicingMethod)("JobInvoicingMethodId"))

                            ' The second result set holds the budget lines. It is read through the
                            ' same reader, so the order of the result sets matters to this code.
                            reader.NextResult()
                            'Load Lines
                            LoadProperty(_LinesProperty, JobBudgetLineList.GetList(reader))

                        Else
                            ' Thrown when the job id returns no header row, so no budget is built
                            ' with default values.
                            Throw New DoesNotExistException(GetType(JobBudget))
                        End If
                    End Using
                End Using
            End Using
        End Sub

#End Region

#Region "Create"

        ''' <summary>
        ''' Not supported, a job budget cannot create a job
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            'This should never be called as an insert creates a job and a list of JobBudgets
            Throw New NotSupportedException("Job budgets for a job cannot create a job, only inserts and updates to budget lines should occur")

        End Sub
#End Region

#Region "Update"

        ''' <summary>
        ''' Updates the budget of an existing Job
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            ' Runs inside the transaction scope set on this method, so the line changes and the
            ' log entry commit or roll back together.
            DoInsertUpdate()
        End Sub

#End Region

#Region "Delete"

        ''' <summary>
        ''' Not supported, a job budget cannot delete a job
        ''' </summary>
        ''' <param name="criteria">id of job to delete</param>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of Job, Integer))
            'This should never be called as a delete removes a job and its list of JobBudgets
            Throw New NotSupportedException("Job budgets for a job cannot delete a job, only inserts and updates to budget lines should occur")

        End Sub
#End Region

#Region "Helper Methods"
        ''' <summary>
        ''' Used by the Update portal to persist changes
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                    ' Saves the child lines through their own data access. The budget header
                    ' itself is never written from this class.
                    FieldManager.UpdateChildren(Me)
                    ' The log entry is written after the children are saved. If the save throws,
                    ' no entry is logged.
                    ApplicationLog.WriteEntry(Me.Id, Me.[GetType](), If(Me.IsNew, ApplicationLogAction.AddRecord, ApplicationLogAction.AmendRecord))
                End Using
            End Using
        End Sub

#End Region

#End Region

#Region "ILockableObject"
        ''' <summary>
        ''' Explicit implementation that exposes Description to the locking code without adding a
        ''' second public member.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
            Get
                Return Me.Description
            End Get
        End Property

        ''' <summary>
        ''' Explicit implementation that exposes Id to the locking code through the interface.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property

#End Region

    End Class
End Namespace
