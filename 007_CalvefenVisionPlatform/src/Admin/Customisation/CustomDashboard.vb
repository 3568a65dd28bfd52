Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Admin.Customisation

    ''' <summary>
    ''' Editable dashboard definition for a ribbon page, saved through the [admin] stored procedures
    ''' and lockable through ILockableObject. A new object gets defaults in DataPortal_Create, and
    ''' both insert and update go through one merge procedure. A whole object can also be exported
    ''' to, or imported from, a binary file.
    ''' </summary>
    <Serializable()>
    Public Class CustomDashboard

        Inherits CalvefenBusinessBase(Of CustomDashboard)
        Implements ILockableObject

#Region "Properties"

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _RibbonPage As PropertyInfo(Of ApplicationRibbonPage) = RegisterProperty(Of ApplicationRibbonPage)(Function(c) c.RibbonPage)
        <Required>
        Public Property RibbonPage As ApplicationRibbonPage
            Get
                Return GetProperty(_RibbonPage)
            End Get
            Set(value As ApplicationRibbonPage)
                SetProperty(_RibbonPage, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Required>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CaptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Caption)
        <Required>
        Public Property Caption As String
            Get
                Return GetProperty(_CaptionProperty)
            End Get
            Set(value As String)
                SetProperty(_CaptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TooltipProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Tooltip)
        Public Property Tooltip As String
            Get
                Return GetProperty(_TooltipProperty)
            End Get
            Set(value As String)
                SetProperty(_TooltipProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Must be positive. New objects start at 1.
        ''' </summary>
        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortOrder)
        <Required>
        <PositiveRange>
        Public Property SortOrder As Integer
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IconProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.Icon)
        Public Property Icon As Byte()
            Get
                Return GetProperty(_IconProperty)
            End Get
            Set(value As Byte())
                SetProperty(_IconProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Raw layout bytes. New objects get the UTF-8 bytes of the NewCustomDashboard resource
        ''' text, and HasReport warns when this is Nothing.
        ''' </summary>
        Private Shared ReadOnly _DashboardLayoutProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.DashboardLayout)
        Public Property DashboardLayout As Byte()
            Get
                Return GetProperty(_DashboardLayoutProperty)
            End Get
            Set(value As Byte())
                SetProperty(_DashboardLayoutProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AutoRefreshProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AutoRefresh)
        Public Property AutoRefresh As Boolean
            Get
                Return GetProperty(_AutoRefreshProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AutoRefreshProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AutoRefreshInMinutesProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AutoRefreshInMinutes)
        ''' <summary>
        ''' Must be between 5 and 480. It defaults to 240 and, through CanWriteProperty, can only be
        ''' written while AutoRefresh is True.
        ''' </summary>
        <Range(5, 480)>
        Public Property AutoRefreshInMinutes As Integer
            Get
                Return GetProperty(_AutoRefreshInMinutesProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AutoRefreshInMinutesProperty, value)
            End Set
        End Property

#End Region

#Region "Import/Export"

        ''' <summary>
        ''' Serializes this whole object, including Id and all rule and state data, with
        ''' BinaryFormatter. FileMode.Create overwrites any existing file at filePath.
        ''' </summary>
        Public Sub SaveToBinaryFile(filePath As String)
            Using stream As FileStream = File.Open(filePath, FileMode.Create, FileAccess.ReadWrite)
                Dim binaryFormatter As BinaryFormatter = New BinaryFormatter()
                binaryFormatter.Serialize(stream, Me)
            End Using
        End Sub

        ''' <summary>
        ''' Deserializes a CustomDashboard through a CustomisationFileBinder built for that type. It
        ''' then copies the loaded copy's values onto this instance instead of replacing it. Only
        ''' writable properties are copied, so this object keeps its own Id: Id has no setter, which
        ''' makes CanWrite False and skips it.
        ''' </summary>
        Public Sub LoadFromBinaryFile(filePath As String)
            Using stream As FileStream = File.Open(filePath, FileMode.Open, FileAccess.Read)
                Dim binaryFormatter As BinaryFormatter = New BinaryFormatter()
                binaryFormatter.Binder = New CustomisationFileBinder(GetType(CustomDashboard))
                Dim deserializeCustomDashboard As CustomDashboard = CType(binaryFormatter.Deserialize(stream), CustomDashboard)
                ' BypassPropertyChecks lets the setters write without per-property checks such as
                ' CanWriteProperty. This matters because the order of properties from
                ' GetProperties is not fixed, so AutoRefreshInMinutes may be copied before
                ' AutoRefresh.
                Using (BypassPropertyChecks)
                    Dim properties() As System.Reflection.PropertyInfo = Me.GetType().GetProperties()

                    ' Assign properties to current object
                    For Each propInfo As System.Reflection.PropertyInfo In properties
                        If propInfo.CanWrite Then AssignValue(propInfo.Name, deserializeCustomDashboard)
                    Next
                End Using
                ' Rules are checked once after all values are in place, and MarkDirty makes the
                ' next save persist the imported values.
                CheckRules()
                MarkDirty()
            End Using
        End Sub

        ''' <summary>
        ''' Copies one property from source to this object by reflection. Any exception is
        ''' swallowed, so a property that cannot be copied keeps its current value and the import
        ''' goes on.
        ''' </summary>
        Private Sub AssignValue(ByVal propertyName As String, ByVal source As CustomDashboard)
            Try
                Me.GetType.GetProperty(propertyName).SetValue(Me, Me.GetType.GetProperty(propertyName).GetValue(source, Nothing), Nothing)
            Catch ex As System.Exception

            End Try
        End Sub

#End Region

#Region "Validation"


        ''' <summary>
        ''' AutoRefreshInMinutes is locked while AutoRefresh is False. For example, with AutoRefresh
        ''' False a UI edit of the interval is refused. Every other property defers to the base
        ''' class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_AutoRefreshInMinutesProperty.Name) Then
                If AutoRefresh = False Then Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Description must be unique against the Title column of [admin].[CustomDashboard],
            ' with CustomDashboardId as the key column. Priority 5 runs it before HasReport at 10.
            ValidationRules.AddRule(AddressOf NoDuplicatesAllowed,
                                    New NoDuplicatesAllowedArgs(_DescriptionProperty, "[admin].[CustomDashboard]", "Title", "CustomDashboardId"),
                                    5)

            ValidationRules.AddRule(Of CustomDashboard)(AddressOf HasReport, _DashboardLayoutProperty, 10)
        End Sub

        ''' <summary>
        ''' Fails only when DashboardLayout is Nothing. It reports at Warning severity rather than
        ''' as an error, so an empty layout is flagged but treated more leniently than a broken
        ''' rule.
        ''' </summary>
        Private Shared Function HasReport(ByVal target As CustomDashboard, ByVal e As RuleArgs) As Boolean
            If target.DashboardLayout Is Nothing Then
                e.Description = "No dashboard has been designed."
                e.Severity = RuleSeverity.Warning
                Return False
            End If

            Return True
        End Function

#End Region

#Region "Constructor"
        ''' <summary>
        ''' Private, so instances are made only through the data portal.
        ''' </summary>
        Private Sub New()
            ' Require use of factory method
        End Sub

#End Region

#Region "Factory Methods"

#Region "Create"

        ''' <summary>
        ''' Sets defaults for a new dashboard: a fresh Id from GetNextId, sort order 1, active, auto
        ''' refresh off with a 240-minute interval, and the starter layout. The base create runs
        ''' after these loads.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_SortOrderProperty, 1)
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_AutoRefreshProperty, False)
            LoadProperty(_AutoRefreshInMinutesProperty, 240)
            LoadProperty(_DashboardLayoutProperty, Encoding.UTF8.GetBytes(Convert.ToString(My.Resources.NewCustomDashboard)))
            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region "Fetch"

        ''' <summary>
        ''' Loads a single dashboard with [admin].[getCustomDashboard], reading only the first row.
        ''' An empty result throws DoesNotExistException instead of leaving an empty object.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomDashboard, Integer))
            Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[getCustomDashboard]"
                    cmd.Parameters.AddWithValue("@CustomDashboardId", criteria.Value)

                    Using sdr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not sdr.Read Then
                            Throw New DoesNotExistException(GetType(CustomDashboard))
                        End If

                        LoadProperty(_IdProperty, sdr.GetInteger("CustomDashboardId"))
                        LoadProperty(_RibbonPage, sdr.GetEnum(Of ApplicationRibbonPage)("RibbonPageId"))
                        LoadProperty(_DescriptionProperty, sdr.GetString("Title"))
                        LoadProperty(_CaptionProperty, sdr.GetString("Caption"))
                        LoadProperty(_TooltipProperty, sdr.GetString("Tooltip"))
                        LoadProperty(_ActiveProperty, sdr.GetBoolean("IsActive"))
                        LoadProperty(_SortOrderProperty, sdr.GetInteger("SortOrder"))
                        LoadProperty(_AutoRefreshProperty, sdr.GetInteger("AutoRefresh"))
                        LoadProperty(_AutoRefreshInMinutesProperty, sdr.GetInteger("AutoRefreshInMinutes"))
                        ' TryCast yields Nothing when the column value is not a byte array, so a
                        ' null Icon or DashboardLayout is loaded as Nothing.
                        LoadProperty(_IconProperty, TryCast(sdr.GetValue("Icon"), Byte()))
                        LoadProperty(_DashboardLayoutProperty, TryCast(sdr.GetValue("DashboardLayout"), Byte()))
                    End Using
                End Using
            End Using
        End Sub

#End Region

#Region "Update / Insert"
        ''' <summary>
        ''' Insert and update share DoInsertUpdate, and both run inside a TransactionScope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub
#End Region

#Region "Delete"

        ''' <summary>
        ''' Deletes by key through [admin].[deleteCustomDashboard]. The application log entry is
        ''' written before the delete command runs.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of CustomDashboard, Integer))

            Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[deleteCustomDashboard]"

                    cmd.Parameters.AddWithValue("@CustomDashboardId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

#Region "Insert Update (Core)"

        ''' <summary>
        ''' Saves through [admin].[mergeCustomDashboard] for both new and existing rows. The current
        ''' Id is sent as an input-output parameter, and the value the procedure returns becomes the
        ''' object's Id.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[mergeCustomDashboard]"
                    Dim newId As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@CustomDashboardId", Me.Id)
                    newId.Direction = ParameterDirection.InputOutput

                    cmd.Parameters.AddWithValue("@RibbonPageId", RibbonPage)
                    cmd.Parameters.AddWithValue("@Title", Description)
                    cmd.Parameters.AddWithValue("@Caption", Caption)
                    cmd.Parameters.AddWithValue("@Tooltip", Tooltip)
                    ' A missing icon is sent as DBNull. The type is set to VarBinary because
                    ' AddWithValue cannot infer a type from DBNull.
                    cmd.Parameters.AddWithValue("@Icon", IIf(Icon Is Nothing, DBNull.Value, Icon)).SqlDbType = SqlDbType.VarBinary
                    cmd.Parameters.AddWithValue("@IsActive", Active)
                    cmd.Parameters.AddWithValue("@SortOrder", SortOrder)
                    cmd.Parameters.AddWithValue("@AutoRefresh", AutoRefresh)
                    cmd.Parameters.AddWithValue("@AutoRefreshInMinutes", AutoRefreshInMinutes)
                    ' The layout is passed as-is, without a DBNull conversion, and is typed
                    ' explicitly as VarBinary.
                    cmd.Parameters.AddWithValue("@DashboardLayout", DashboardLayout).SqlDbType = SqlDbType.VarBinary

                    cmd.ExecuteNonQuery()

                    ' Reads back the Id returned by the procedure, so a new object takes the key
                    ' the merge stored.
                    LoadProperty(_IdProperty, Convert.ToInt32(newId.Value))

                    ' IsNew is still True at this point during an insert, because CSLA marks the
                    ' object old only after DataPortal_Insert returns. The log therefore records
                    ' Create for inserts and Modification for updates.
                    ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, ApplicationLogAction.Create, ApplicationLogAction.Modification))
                End Using
            End Using
        End Sub

#End Region

#End Region

#Region "Interface Implementation"

        ''' <summary>
        ''' The ILockableObject members are private, so Description and Id reach lock handling only
        ''' through the interface.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
            Get
                Return Me.Description
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property

#End Region

    End Class

End Namespace
