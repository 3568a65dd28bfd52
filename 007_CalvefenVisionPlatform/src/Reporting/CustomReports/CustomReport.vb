' Stores one designed report in the [rpt].[CustomReport] table as a name, group, tooltip and the
' byte array of the report layout. The private constructor leaves creation to the CSLA data
' portal. Fetch loads the row by id with a parameterised select. Insert and update both go through
' one merge stored procedure that returns the row id and the modification time. Delete writes a
' log entry and then calls a delete procedure. Validation rejects a name already used in the table
' and warns when no layout has been designed. The object is exposed as lockable through its Id and
' an empty description.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.CustomReports

  ''' <summary>
  ''' This business object represents a 'custom report' in that it represents the report 'shell'
  ''' allowing the WinUI code to handle the report designing. Note - this object is <b>not</b> based
  ''' actually on ReportingBusinessBase as otherwise this class would be really bloated for no additional
  ''' gain, as the 'only' data inside CustomReport is the actual report definition defined by ReportData
  ''' at the BusinessBase level. All other framework / business object levels of code would be totally
  ''' unused.
  ''' </summary>
  <Serializable()>
  Public Class CustomReport
    Inherits CalvefenBusinessBase(Of CustomReport)
    Implements ILockableObject

#Region " Business Methods "

#Region " Properties "

    ''' <summary>
    ''' Read-only to callers; the value is set only when a row is fetched or after the merge
    ''' procedure returns the assigned id.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _ReportNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ReportName)
    <Required(), StringLength(50)>
    Public Property ReportName As String
      Get
        Return GetProperty(_ReportNameProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_ReportNameProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly _ReportGroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ReportGroup)
    <StringLength(50)>
    Public Property ReportGroup As String
      Get
        Return GetProperty(_ReportGroupProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_ReportGroupProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly _ToolTipTextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ToolTipText)
    <Required(), StringLength(100)>
    Public Property ToolTipText As String
      Get
        Return GetProperty(_ToolTipTextProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_ToolTipTextProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Nothing means no layout has been designed yet. HasReport reports that case, and
    ''' DoInsertUpdate sends it to the database as DBNull.
    ''' </summary>
    Private Shared ReadOnly _ReportDataProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.ReportData)
    Public Property ReportData As Byte()
      Get
        Return GetProperty(_ReportDataProperty)
      End Get
      Set(ByVal Value As Byte())
        SetProperty(_ReportDataProperty, Value)
      End Set
    End Property

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ' Checks ReportName against the ReportName column of [rpt].[CustomReport], with
      ' CustomReportId as the key column. It runs at priority 5, ahead of the layout check at 10.
      ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, _
                              New CommonRules.NoDuplicatesAllowedArgs(_ReportNameProperty, "[rpt].[CustomReport]", "ReportName", "CustomReportId", Nothing), 5)

      ValidationRules.AddRule(Of CustomReport)(AddressOf HasReport, _ReportDataProperty, 10)
    End Sub

    ''' <summary>
    ''' Returns False when there is no layout, but with Warning severity, so the broken rule is
    ''' advisory rather than an error.
    ''' </summary>
    Private Shared Function HasReport(ByVal target As CustomReport, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.ReportData Is Nothing Then
        e.Description = "No report has been designed."
        e.Severity = Csla.Validation.RuleSeverity.Warning
        Return False
      Else
        Return True
      End If
    End Function

#End Region

#Region " Authorisation Rules "

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so callers cannot construct the object directly.
    ''' </summary>
    Private Sub New()
      ' require use of factory methods
    End Sub

#End Region

#Region " Web Target "

#Region " Web Target Call "

#End Region

#End Region

#Region " Dataportal Hooks "

    Protected Overrides Sub DataPortal_Create()
      ' A new report starts with no layout, so the HasReport warning applies until a design is
      ' assigned.
      LoadProperty(_ReportDataProperty, CType(Nothing, Byte()))
      MyBase.DataPortal_Create()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomReport, Integer))

      Using conn As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlClient.SqlCommand = conn.Connection.CreateCommand()
          cmd.CommandType = CommandType.Text
          ' Only the fixed table and column names are formatted into the text; the id goes in as a
          ' parameter.
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @CustomReportId", _
                                          "[rpt].[CustomReport]", "CustomReportId")
          cmd.Parameters.AddWithValue("@CustomReportId", criteria.Value)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())

            ' An id with no matching row raises DoesNotExistException instead of returning an
            ' empty object.
            If Not dr.Read() Then
              Throw New DoesNotExistException(GetType(CustomReport))
            End If

            With dr
              LoadProperty(_IdProperty, .GetInteger("CustomReportId"))
              LoadProperty(_ReportNameProperty, .GetString("ReportName"))
              LoadProperty(_ReportGroupProperty, .GetString("ReportGroup"))
              LoadProperty(_ToolTipTextProperty, .GetString("ToolTipText"))
              LoadProperty(_ReportDataProperty, DirectCast(.GetValue("ReportData"), Byte()))
            End With

          End Using

        End Using

      End Using

    End Sub

    ''' <summary>
    ''' Insert and update share one code path inside a transaction scope; the merge procedure
    ''' handles both new and existing rows.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()
      DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
      DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of CustomReport, Integer))

      Using conn As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        ' The delete is logged before the delete procedure runs.
        ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)

        Using cmd As SqlClient.SqlCommand = conn.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[rpt].[deleteCustomReport]"
          cmd.Parameters.AddWithValue("@CustomReportId", criteria.Value)
          cmd.ExecuteNonQuery()
        End Using

      End Using

    End Sub

    Private Sub DoInsertUpdate()

      Using conn As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlClient.SqlCommand = conn.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[rpt].[mergeCustomReport]"

          With cmd.Parameters
            ' InputOutput, so a new object sends its current Id and reads back the id that the
            ' procedure assigns.
            Dim prmCustomReportId As SqlClient.SqlParameter = .AddWithValue("@CustomReportId", Id)
            prmCustomReportId.Direction = ParameterDirection.InputOutput

            ' Sent as the local time but read back afterwards, so the object keeps whatever
            ' timestamp the procedure stored.
            Dim prmLastModifiedDateTime As SqlClient.SqlParameter = .AddWithValue("@LastModifiedOn", Now())
            prmLastModifiedDateTime.Direction = ParameterDirection.InputOutput

            .AddWithValue("@Reportname", ReportName)
            .AddWithValue("@ReportGroup", ReportGroup)
            .AddWithValue("@TooltipText", ToolTipText)
            ' Typed explicitly as VarBinary so that a Nothing layout can be passed as DBNull,
            ' since AddWithValue cannot infer a type from DBNull.
            .Add("@ReportData", SqlDbType.VarBinary).Value = If(ReportData, CObj(DBNull.Value))
            .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
            .AddWithValue("@ApplicationKey", "Vision453609U")

            cmd.ExecuteNonQuery()

            ' Must follow ExecuteNonQuery, because the output parameters are filled only when the
            ' command completes.
            LoadProperty(_IdProperty, CType(prmCustomReportId.Value, Integer))

            _LastModifiedDateTime = CType(prmLastModifiedDateTime.Value, Date)
            _LastModifiedBy = Principal.CurrentPrincipal().UserName
            ' IsNew is still True during DataPortal_Insert, so the creation fields are stamped
            ' only on the first save and copy the modification values.
            If IsNew Then
              _CreationDateTime = _LastModifiedDateTime
              _CreatedBy = _LastModifiedBy
            End If

            ' Update child object's parent ID (if/when applicable)
            FieldManager.UpdateChildren(Me)
            ' The log action follows IsNew: Create on the first save and Update afterwards, always
            ' with the id returned by the procedure.
            ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))

          End With
        End Using


      End Using
    End Sub

    ''' <summary>
    ''' The lock identity is the database id, so an unsaved report still carries the Id value it was
    ''' created with.
    ''' </summary>
    Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
      Get
        Return Id
      End Get
    End Property

    ''' <summary>
    ''' No description is supplied to the locking mechanism.
    ''' </summary>
    Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
      Get
        Return String.Empty
      End Get
    End Property

#End Region

#End Region

  End Class

End Namespace
