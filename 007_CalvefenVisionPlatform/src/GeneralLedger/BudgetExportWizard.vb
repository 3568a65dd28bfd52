' Builds an in-memory budget table for export: one row per account, with one decimal column per
' period of the target year, filled from the source year's budget figures. GetObject checks access
' and creates a new instance with default filters. The caller then sets the years, data source and
' filters and calls Save. Because the object is new, Save runs DataPortal_Insert locally, which
' builds the table instead of writing anything. The result sits in a private field and is read
' back with GetBudgetData on the object Save returns, while ExportDataSource reaches the stored
' procedure as its integer value.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace GeneralLedger
<Serializable()> _
Public Class BudgetExportWizard
    Inherits CalvefenBusinessBase(Of BudgetExportWizard)
    Implements IBudgetExportWizard

    ''' <summary>
    ''' Values go to the stored procedure as integers (AllZero 0, FinancialBudget 1, CashBudget 2,
    ''' Actual 3), so reordering the members would change what the procedure receives.
    ''' </summary>
    Public Enum ExportData
        AllZero = 0
        FinancialBudget
        CashBudget
        Actual
    End Enum

    ''' <summary>
    ''' No code in this class loads _IdProperty, so Id stays at its default of 0.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public Property FileName As String Implements IBudgetExportWizard.FileName
        Get
            Return GetProperty(_FileNameProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_FileNameProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _FileNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FileName)

    Public Property ExportDataSource As ExportData
        Get
            Return GetProperty(_ExportDataSourceProperty)
        End Get
        Set(ByVal value As ExportData)
            SetProperty(_ExportDataSourceProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _ExportDataSourceProperty As PropertyInfo(Of ExportData) = RegisterProperty(Of ExportData)(Function(c) c.ExportDataSource)

    <Validation.Required()> _
    Public Property SourceYear As Integer
        Get
            Return GetProperty(_SourceYearProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SourceYearProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _SourceYearProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceYear)

    <Validation.Required()> _
    Public Property TargetYear As Integer
        Get
            Return GetProperty(_TargetYearProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TargetYearProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _TargetYearProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TargetYear)

    <Validation.ReportRequired()>
    Public Property Segment1 As String
        Get
            Return GetProperty(_Segment1Property)
        End Get
        Set(ByVal value As String)
            SetProperty(_Segment1Property, value)
        End Set
    End Property
    Private Shared ReadOnly _Segment1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1)

    <Validation.ReportRequired()>
    Public Property Segment2 As String
        Get
            Return GetProperty(_Segment2Property)
        End Get
        Set(ByVal value As String)
            SetProperty(_Segment2Property, value)
        End Set
    End Property
    Private Shared ReadOnly _Segment2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2)

    <Validation.ReportRequired()>
    Public Property Segment3 As String
        Get
            Return GetProperty(_Segment3Property)
        End Get
        Set(ByVal value As String)
            SetProperty(_Segment3Property, value)
        End Set
    End Property
    Private Shared ReadOnly _Segment3Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3)

    <Validation.ReportRequired()>
    Public Property Segment4 As String
        Get
            Return GetProperty(_Segment4Property)
        End Get
        Set(ByVal value As String)
            SetProperty(_Segment4Property, value)
        End Set
    End Property
    Private Shared ReadOnly _Segment4Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4)

    <Validation.ReportRequired()>
    Public Property Segment5 As String
        Get
            Return GetProperty(_Segment5Property)
        End Get
        Set(ByVal value As String)
            SetProperty(_Segment5Property, value)
        End Set
    End Property
    Private Shared ReadOnly _Segment5Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5)

    <Validation.ReportRequired()> _
    Public Property SortCode As String
        Get
            Return GetProperty(_SortCodeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SortCodeProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)

    <Validation.ReportRequired()>
    Public Property AccountType As String
        Get
            Return GetProperty(_AccountTypeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_AccountTypeProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountType)

    Public Property OpenFileAfterCreation As Boolean Implements IBudgetExportWizard.OpenFileAfterCreation
        Get
            Return GetProperty(_OpenFileAfterCreationProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_OpenFileAfterCreationProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _OpenFileAfterCreationProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.OpenFileAfterCreation)

    Protected Overrides ReadOnly Property BypassSecurityChecks As Boolean
        Get
            ' Only certain users are allowed to run this wizard.
            ' These controls implemented on the menu options.
            Return True

        End Get
    End Property

    ''' <summary>
    ''' The access check runs before the base Save, so an unauthorised user gets a SecurityException
    ''' and DataPortal_Insert never runs.
    ''' </summary>
    Public Overrides Function Save() As BudgetExportWizard
        If Not CanAccess() Then
            Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Process", GetType(BudgetExportWizard).Name))
        End If

        Return MyBase.Save
    End Function

    ''' <summary>
    ''' Explicit interface implementation that routes callers holding an IBudgetExportWizard through
    ''' the same checked Save.
    ''' </summary>
    Private Function IBudgetExportWizard_Save() As IBudgetExportWizard Implements IBudgetExportWizard.Save
        Return Save()
    End Function


    ''' <summary>
    ''' Stays Nothing until DataPortal_Insert runs. GetBudgetData returns it as is, so calling it
    ''' before Save yields Nothing.
    ''' </summary>
    Private _data As DataTable = Nothing

    Public Function GetBudgetData() As DataTable Implements IBudgetExportWizard.GetBudgetData
        Return _data
    End Function

#Region " Factory Methods "
    Public Shared Function GetObject() As BudgetExportWizard
        ' Access is checked before the data portal creates the instance, with "Add" in the
        ' exception message.
        If Not CanAccess() Then
            Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(BudgetExportWizard).Name))
        End If

        Return DataPortal.Create(Of BudgetExportWizard)
    End Function

    Private Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub DataPortal_Create()

        ' LoadProperty sets starting values without marking the object dirty or running property
        ' rules. Every filter starts at "-2" and is sent in that form unless the caller changes
        ' it.
        LoadProperty(_SortCodeProperty, "-2")
        LoadProperty(_AccountTypeProperty, "-2")
        LoadProperty(_Segment1Property, "-2")
        LoadProperty(_Segment2Property, "-2")
        LoadProperty(_Segment3Property, "-2")
        LoadProperty(_Segment4Property, "-2")
        LoadProperty(_Segment5Property, "-2")
        LoadProperty(_OpenFileAfterCreationProperty, True)

        ' The default source is AllZero, sent to the procedure as 0.
        LoadProperty(_ExportDataSourceProperty, ExportData.AllZero)

        MyBase.DataPortal_Create()
    End Sub
#End Region

#Region " Using a Criteria "

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of BudgetExportWizard, Integer))
        Throw New NotImplementedException
    End Sub

#End Region

#Region "Data Access - Insert"
    ''' <summary>
    ''' RunLocal keeps this method on the calling side, so the table it builds stays on the object.
    ''' Manual means no transaction is opened around it, which matches a method that only reads.
    ''' </summary>
    <RunLocal()>
    <Transactional(TransactionalTypes.Manual)>
    Protected Overrides Sub DataPortal_Insert()
        Dim PeriodCount, SourceYearPeriodCount As Integer
        PeriodCount = 0
        SourceYearPeriodCount = 0

        _data = New DataTable
        _data.TableName = "Budget"

        ' The three fixed columns take indexes 0 to 2, so period p of the target year lands at
        ' column index 2 + p, the offset used when rows are filled below.
        _data.Columns.Add("Code", GetType(String))
        _data.Columns.Add("Description", GetType(String))
        _data.Columns.Add("AccountType", GetType(String))

        'Peiod headers
        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' Adds one Decimal column per target-year period, named by its Description and added
            ' in PeriodId order, and PeriodCount ends as the number of such columns. Two periods
            ' with the same Description would make Columns.Add throw a DuplicateNameException.
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand()
                cm.CommandType = CommandType.Text
                cm.CommandText = String.Format("SELECT {0} FROM {1} WHERE {2} = @YearId ORDER BY {3} ASC",
                                               "Description", "[gl].[Period]",
                                               "YearId", "PeriodId")
                cm.Parameters.AddWithValue("@YearId", TargetYear)
                Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cm.ExecuteReader)
                    While dr.Read()
                        _data.Columns.Add(dr.GetString("Description"), GetType(Decimal))

                        PeriodCount += 1
                    End While
                End Using
            End Using

            'Determine the number of periods for the source year
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand()
                ' COUNT yields a single value even for a year with no periods, in which case it is
                ' 0.
                cm.CommandType = CommandType.Text
                cm.CommandText = String.Format("SELECT COUNT({0}) FROM {1} WHERE {2} = @YearId", "PeriodId", "[gl].[Period]", "YearId")
                cm.Parameters.AddWithValue("@YearId", SourceYear)
                SourceYearPeriodCount = Convert.ToInt32(cm.ExecuteScalar)
            End Using

            'Main data table for budget
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand()
                ' For each account, the filling loop expects the procedure to return one row per
                ' source-year period, consecutively and in period order. It relies on that layout
                ' rather than grouping rows by account code.
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[gl].[getAccountBudgets]"
                cm.Parameters.AddWithValue("@YearId", SourceYear)
                cm.Parameters.AddWithValue("@ExportData", CInt(ExportDataSource))

                ' Extended properties
                cm.Parameters.AddTableParameter("@SortCode", Me.SortCode)
                ' Each filter is passed through the AddTableParameter extension under its own
                ' parameter name, exactly as held on the object, including the "-2" default.
                cm.Parameters.AddTableParameter("@AccountType", Me.AccountType)
                cm.Parameters.AddTableParameter("@Segment1", Me.Segment1)
                cm.Parameters.AddTableParameter("@Segment2", Me.Segment2)
                cm.Parameters.AddTableParameter("@Segment3", Me.Segment3)
                cm.Parameters.AddTableParameter("@Segment4", Me.Segment4)
                cm.Parameters.AddTableParameter("@Segment5", Me.Segment5)

                Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cm.ExecuteReader)
                    ' Each pass starts on an account's first period row, and the fixed columns
                    ' come from that row.
                    While dr.Read
                        Dim newRow As DataRow
                        newRow = _data.NewRow
                        newRow("Code") = dr.GetString("AccountCode")
                        newRow("Description") = dr.GetString("AccountDescription")
                        newRow("AccountType") = dr.GetString("AccountType")

                        ' Walks the source periods, copying each value into the matching target
                        ' column while one exists. It advances the reader after every period but
                        ' the last, so the next outer Read lands on the next account. Example:
                        ' with 13 source periods and 12 target periods, the thirteenth value is
                        ' read but dropped.
                        For p As Integer = 1 To SourceYearPeriodCount
                            If p <= PeriodCount Then
                                newRow(2 + p) = dr.GetDecimal("BudgetValue")
                            End If

                            If p <> SourceYearPeriodCount Then
                                dr.Read()
                            End If
                        Next

                        ' When the target year has more periods, the extra columns repeat the last
                        ' source value still on the reader. Example: with 12 source and 13 target
                        ' periods, period 12's value goes into both column index 14 and column
                        ' index 15.
                        For p As Integer = (SourceYearPeriodCount + 1) To PeriodCount
                            newRow(2 + p) = dr.GetDecimal("BudgetValue")
                        Next

                        _data.Rows.Add(newRow)
                    End While
                End Using
            End Using
        End Using

    End Sub
#End Region

#Region "Data Access - Update"
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
        Throw New NotImplementedException
    End Sub
#End Region

#Region "Data Access - Delete"
    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of BudgetExportWizard, Integer))
        Throw New NotImplementedException
    End Sub
#End Region

End Class
End Namespace
