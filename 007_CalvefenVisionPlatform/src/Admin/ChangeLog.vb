' Deletes change-log history up to a chosen date for selected record categories. ChangeLog is a
' root object that reads the database server's current time as MaxDate, defaults DeleteUpTo to one
' day earlier, and loads a ChangeLogList. That list has one ChangeLogs entry per category with
' qualifying history, plus an Other entry. Validation rules clamp DeleteUpTo to MaxDate and then
' copy it onto every entry. Saving updates the children inside a transaction, so
' ChangeLogList.Child_Update logs each selected category and calls the [admin].[deleteChangeLog]
' stored procedure once for all of them.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Admin
<Serializable()>
Public Class ChangeLog
    Inherits CalvefenBusinessBase(Of ChangeLog)

    ''' <summary>
    ''' Id is never read from data: both Create and Fetch load the constant 1.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _DeleteUpToProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DeleteUpTo)
    Public Property DeleteUpTo As Date
        Get
            Return GetProperty(_DeleteUpToProperty)
        End Get
        Set(value As Date)
            SetProperty(_DeleteUpToProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _MaxDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.MaxDate)
    Public ReadOnly Property MaxDate As Date
        Get
            Return GetProperty(_MaxDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _ChangeLogsProperty As PropertyInfo(Of ChangeLogList) = RegisterProperty(Of ChangeLogList)(Function(c) c.ChangeLogs)
    Public ReadOnly Property ChangeLogs As ChangeLogList
        Get
            Return GetProperty(_ChangeLogsProperty)
        End Get
    End Property

    ''' <summary>
    ''' Security checks are bypassed exactly when CanAccess returns True.
    ''' </summary>
    Protected Overrides ReadOnly Property BypassSecurityChecks As Boolean
        Get

            Return CanAccess()


        End Get
    End Property

    Private Sub New()
        DisableIEditableObject = True

    End Sub

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' CSLA runs lower priority numbers first, so ValidateDate (priority 0) clamps the date
        ' before UpdateDeleteUpTo (priority 1) copies it to the children, and no child receives a
        ' date later than MaxDate.
        ValidationRules.AddRule(AddressOf UpdateDeleteUpTo, _DeleteUpToProperty, 1)

        ValidationRules.AddRule(AddressOf ValidateDate, _DeleteUpToProperty, 0)
    End Sub

    Private Shared Function UpdateDeleteUpTo(target As ChangeLog, e As Csla.Validation.RuleArgs) As Boolean
        ' Copies the root cutoff onto every entry, selected for deletion or not, so all entries
        ' hold the same DeleteUpTo; the rule always passes.
        For Each ChangeLogs As ChangeLogs In target.ChangeLogs
            ChangeLogs.DeleteUpTo = target.DeleteUpTo
        Next
        Return True

    End Function

    Private Shared Function ValidateDate(target As ChangeLog, e As Csla.Validation.RuleArgs) As Boolean

        ' Example: MaxDate is today at 10:00 and the user enters tomorrow, so DeleteUpTo is reset
        ' to today at 10:00; earlier dates stay as entered.
        If target.DeleteUpTo > target.MaxDate Then
            target.DeleteUpTo = target.MaxDate
        End If


        Return True
    End Function

    Public Overrides ReadOnly Property IsSavable As Boolean
        Get
            If MyBase.IsSavable Then
                ' Savable only when the base allows it and at least one entry is marked
                ' DeleteAction; an empty list or no selection gives False.
                If ChangeLogs.Any(Function(o) o.DeleteAction) Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return False

        End Get
    End Property

    <RunLocal()>
    Private Sub DataPortal_Create()

        LoadProperty(_IdProperty, 1)

        ' MaxDate comes from the database server clock, not the client. Example: if GETDATE
        ' returns 10:00 on one day, DeleteUpTo starts at 10:00 the previous day.
        LoadProperty(_MaxDateProperty, ScalarCommand.Execute(Of Date)("SELECT GETDATE()"))
        LoadProperty(_DeleteUpToProperty, Me.MaxDate.AddDays(-1))

        Dim newTime As Date = ScalarCommand.Execute(Of Date)("SELECT GETDATE()")

        ' LoadProperty does not run validation rules, so the children are not given the root's
        ' DeleteUpTo here.
        LoadProperty(_ChangeLogsProperty, ChangeLogList.GetList)
        MyBase.DataPortal_Create()
    End Sub

    ''' <summary>
    ''' Loads the same values as DataPortal_Create; the criteria value is not read.
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of ChangeLog, Integer))

        LoadProperty(_IdProperty, 1)

        LoadProperty(_MaxDateProperty, ScalarCommand.Execute(Of Date)("SELECT GETDATE()"))
        LoadProperty(_DeleteUpToProperty, Me.MaxDate.AddDays(-1))

        Dim newTime As Date = ScalarCommand.Execute(Of Date)("SELECT GETDATE()")

        LoadProperty(_ChangeLogsProperty, ChangeLogList.GetList)

    End Sub

    ''' <summary>
    ''' Runs the child update inside a TransactionScope with a 600 second timeout, so work on
    ''' enlisted connections commits or rolls back as one unit.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope, 600)>
    Private Sub DataPortal_Update()
        DoInsertUpdate()
    End Sub


    Friend Sub DoInsertUpdate()
        ' Holds the Platform connection manager open while the children update, and
        ' ChangeLogList.Child_Update requests the same manager.
        Using connection As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Me.FieldManager.UpdateChildren()
        End Using
    End Sub

End Class

<Serializable>
Public Class ChangeLogList
    Inherits CalvefenBusinessListBase(Of ChangeLogList, ChangeLogs)

    Private Function CheckLog(TableName As String) As Boolean

        ' The table and column names are filled in by String.Format, while the category is passed
        ' as the @TableName parameter. A category counts only if it has a row whose TriggerType is
        ' not 'I' and whose UpdateType is not 'E'.
        Const CheckHistoryLog As String = "SELECT NULL " &
                                            "FROM {0} " &
                                                "WHERE {1} = @TableName " &
                                                    "AND {2} <> 'I' " &
                                                    "AND {3} <> 'E'"
        Return ScalarCommand.RecordExists(String.Format(CheckHistoryLog, New Object() {"[admin].[ChangeLog]", "RootParentTableName", "TriggerType", "UpdateType"}), "@TableName", TableName)


    End Function

    Friend Shared Function GetList() As ChangeLogList
        Return DataPortal.FetchChild(Of ChangeLogList)()
    End Function

    Protected Overrides Sub RemoveItem(index As Integer)
        ' The category list is fixed after fetch; any attempt to remove an entry throws.
        Throw New InvalidProgramException("Not Supported")
    End Sub

    Private Sub Child_Fetch()
        RaiseListChangedEvents = False

        ' Each of the twelve named categories is added, in this fixed order, only when CheckLog
        ' finds a qualifying row. Other is always added last, so the list holds between one and
        ' thirteen entries.
        If CheckLog("Account") Then Me.Add(ChangeLogs.GetObject("Account"))
        If CheckLog("Campaign") Then Me.Add(ChangeLogs.GetObject("Campaign"))
        If CheckLog("Customer") Then Me.Add(ChangeLogs.GetObject("Customer"))
        If CheckLog("FixedAsset") Then Me.Add(ChangeLogs.GetObject("FixedAsset"))
        If CheckLog("Job") Then Me.Add(ChangeLogs.GetObject("Job"))
        If CheckLog("Product") Then Me.Add(ChangeLogs.GetObject("Product"))
        If CheckLog("Project") Then Me.Add(ChangeLogs.GetObject("Project"))
        If CheckLog("ServiceItem") Then Me.Add(ChangeLogs.GetObject("ServiceItem"))
        If CheckLog("ServiceModel") Then Me.Add(ChangeLogs.GetObject("ServiceModel"))
        If CheckLog("ServiceRequest") Then Me.Add(ChangeLogs.GetObject("ServiceRequest"))
        If CheckLog("StructuredProduct") Then Me.Add(ChangeLogs.GetObject("StructuredProduct"))
        If CheckLog("Supplier") Then Me.Add(ChangeLogs.GetObject("Supplier"))
        Me.Add(ChangeLogs.GetObject("Other"))

        RaiseListChangedEvents = True
    End Sub

    Private Sub Child_Update()
        Dim ObjectTypeList As New List(Of String)
        Dim cutoffDate As Date
        Using com As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = com.Connection.CreateCommand
                ' Only entries marked DeleteAction are passed on, and each gets an application log
                ' entry with its name and cutoff before the delete runs.
                For Each ChangeLogs As ChangeLogs In Me.Where(Function(o) o.DeleteAction)
                    ObjectTypeList.Add(ChangeLogs.Name)
                    ApplicationLog.WriteClearChangeLogEntry(ChangeLogs.Name, ChangeLogs.DeleteUpTo)
                    ' The last selected entry's date becomes the single cutoff; UpdateDeleteUpTo
                    ' gives every entry the root's date, so it normally matches all of them.
                    cutoffDate = ChangeLogs.DeleteUpTo

                Next

                cmd.CommandText = "[admin].[deleteChangeLog]"
                cmd.CommandType = CommandType.StoredProcedure
                ' Command timeout of 1000 seconds, separate from the 600 second transaction
                ' timeout on DataPortal_Update.
                cmd.CommandTimeout = 1000
                'pass the object types in to the stored procedure
                'so it deletes only records for the selected types
                cmd.Parameters.AddTableParameter("@ObjectType", ObjectTypeList)
                cmd.Parameters.AddWithValue("@DeleteUpdateTime", cutoffDate)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
End Namespace
