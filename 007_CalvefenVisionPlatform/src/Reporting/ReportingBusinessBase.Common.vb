' Defines four report objects. Each holds a string selection of ids, sends it as a table parameter
' to a stored procedure in the rpt schema, and loads the results into a DataSet. GetReport gets an
' instance from the base GetObject with a report title and a default template. The caller sets the
' selection through SourceList, which only forwards to the id property, and sets any filter flags.
' GetReportData reads those properties, so they must be set before it runs. It then opens a
' platform connection, builds the command, adds the parameters and returns the result of
' LoadDataSet. Two of the reports also send an IncludeInactive flag.
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting

    Namespace Common

        <Serializable()>
        Public Class DocumentCategoriesReportPlatform : Inherits ReportingBusinessBase(Of DocumentCategoriesReportPlatform)
#Region "    Business Properties and Methods    "

            ''' <summary>
            ''' Registered with the type and a literal name, so the string must stay equal to the
            ''' property name for GetProperty and SetProperty to find it.
            ''' </summary>
            Private Shared ReadOnly _DocumentCategoryIdProperty As PropertyInfo(Of String) = _
                       RegisterProperty(Of String)(GetType(DocumentCategoriesReportPlatform), New PropertyInfo(Of String)("DocumentCategoryId"))
            ''' <remarks>Collection of Document Categories to be displayed in the report</remarks>
            Public Property DocumentCategoryId() As String
                Get
                    Return GetProperty(_DocumentCategoryIdProperty)
                End Get
                Set(ByVal value As String)
                    SetProperty(_DocumentCategoryIdProperty, value)
                End Set
            End Property

            ''' <summary>
            ''' Lets the selection be supplied through the base type's member without being read
            ''' back through it, and only forwards the value to DocumentCategoryId.
            ''' </summary>
            Public Overrides WriteOnly Property SourceList As String
                Set(value As String)
                    DocumentCategoryId = value
                End Set
            End Property

            ''' <summary>
            ''' Registered from a lambda, so the registered name follows the property automatically.
            ''' </summary>
            Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
                       RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
            ''' <summary>
            ''' Marks the flag as a filtering report parameter and names the DevExpress check-box
            ''' editor type as its control.
            ''' </summary>
            <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering)>
            Public Property IncludeInactive() As Boolean
                Get
                    Return GetProperty(_IncludeInactiveProperty)
                End Get
                Set(value As Boolean)
                    SetProperty(_IncludeInactiveProperty, value)
                End Set
            End Property

#End Region

#Region "    Factory Methods    "

            ''' <summary>
            ''' Passes the title and the caller's default template to the base GetObject, which
            ''' creates the instance.
            ''' </summary>
            Public Shared Function GetReport(defaultTemplate As String) As DocumentCategoriesReportPlatform
                Return GetObject("Document Categories", defaultTemplate)
            End Function

#End Region

#Region "    Inherited Methods    "

            Public Overrides Function GetReportData() As DataSet
                ' Returning from inside these Using blocks still disposes the command and the
                ' connection manager, so LoadDataSet must have finished reading by the time it
                ' returns.
                Using cm As CSLA.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                    ' CreateReportCommand builds the command for the named stored procedure on
                    ' this connection.
                    Using cmd As SqlClient.SqlCommand = Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[DocumentCategories]")
                        ' The id selection goes through the AddTableParameter extension as a table
                        ' parameter, not as a single scalar value.
                        cmd.Parameters.AddTableParameter("@DocumentCategoryId", DocumentCategoryId)
                        cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                        ' The names label the tables of the returned DataSet, and this report
                        ' expects two: Company and DocumentCategories.
                        Return LoadDataSet(cmd, New String() {"Company", "DocumentCategories"})
                    End Using
                End Using
            End Function

#End Region

        End Class

        <Serializable()>
        Public Class LabourRateListReportPlatform : Inherits ReportingBusinessBase(Of LabourRateListReportPlatform)
#Region "    Business Properties and Methods    "

            ''' <summary>
            ''' The literal name must stay equal to LabourRateId, the same as for the other
            ''' string-registered property.
            ''' </summary>
            Private Shared ReadOnly _LabourRateIdProperty As PropertyInfo(Of String) = _
                       RegisterProperty(Of String)(GetType(LabourRateListReportPlatform), New PropertyInfo(Of String)("LabourRateId"))
            ''' <remarks>Collection of Labour Rates to be displayed in the report</remarks>
            Public Property LabourRateId() As String
                Get
                    Return GetProperty(_LabourRateIdProperty)
                End Get
                Set(ByVal value As String)
                    SetProperty(_LabourRateIdProperty, value)
                End Set
            End Property

            ''' <summary>
            ''' Forwards the selection to LabourRateId, which GetReportData sends to the procedure.
            ''' </summary>
            Public Overrides WriteOnly Property SourceList As String
                Set(value As String)
                    LabourRateId = value
                End Set
            End Property

#End Region

#Region "    Factory Methods    "

            ''' <summary>
            ''' The title "Labour Rates" and the caller's template go to the base GetObject.
            ''' </summary>
            Public Shared Function GetReport(defaultTemplate As String) As LabourRateListReportPlatform
                Return GetObject("Labour Rates", defaultTemplate)
            End Function

#End Region

#Region "    Inherited Methods    "

            Public Overrides Function GetReportData() As DataSet
                Using cm As CSLA.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                    ' Unlike the other reports, this command is built directly and set to a stored
                    ' procedure by hand instead of through CreateReportCommand.
                    Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[rpt].[LabourRateList]"
                        ' Only the selected ids filter this report, and no IncludeInactive flag is
                        ' sent.
                        cmd.Parameters.AddTableParameter("@LabourRateId", LabourRateId)
                        ' Two tables are named, Company and LabourRate.
                        Return LoadDataSet(cmd, New String() {"Company", "LabourRate"})
                    End Using
                End Using
            End Function

#End Region

        End Class

        <Serializable()>
        Public Class StaffListReportPlatform : Inherits ReportingBusinessBase(Of StaffListReportPlatform)
#Region "    Business Properties and Methods    "

            ''' <summary>
            ''' The lambda registration keeps the property name in step with StaffId.
            ''' </summary>
            Private Shared ReadOnly _StaffIdProperty As PropertyInfo(Of String) = _
                       RegisterProperty(Of String)(Function(c) c.StaffId)
            ''' <remarks>Collection of staff to be displayed in the report</remarks>
            Public Property StaffId() As String
                Get
                    Return GetProperty(_StaffIdProperty)
                End Get
                Set(ByVal value As String)
                    SetProperty(_StaffIdProperty, value)
                End Set
            End Property

            ''' <summary>
            ''' Forwards the selection to StaffId.
            ''' </summary>
            Public Overrides WriteOnly Property SourceList As String
                Set(value As String)
                    StaffId = value
                End Set
            End Property

#End Region

#Region "    Factory Methods    "

            ''' <summary>
            ''' The title "Staff" and the caller's template go to the base GetObject.
            ''' </summary>
            Public Shared Function GetReport(defaultTemplate As String) As StaffListReportPlatform
                Return GetObject("Staff", defaultTemplate)
            End Function

#End Region

#Region "    Inherited Methods    "

            Public Overrides Function GetReportData() As DataSet
                Using cm As CSLA.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[StaffList]")
                        ' The staff selection is the only parameter, so inactive staff are not
                        ' filtered by a flag here.
                        cmd.Parameters.AddTableParameter("@StaffId", StaffId)
                        ' Four table names are given, so the DataSet holds Company, Staff,
                        ' StaffTypeTable and LabourRateTable.
                        Return LoadDataSet(cmd, New String() {"Company", "Staff", "StaffTypeTable", "LabourRateTable"})
                    End Using
                End Using
            End Function

#End Region
        End Class

        <Serializable()>
        Public Class StaffTypeListReportPlatform : Inherits ReportingBusinessBase(Of StaffTypeListReportPlatform)
#Region "    Business Properties and Methods    "

            ''' <summary>
            ''' Registered by lambda, so the name follows StaffTypeId.
            ''' </summary>
            Private Shared ReadOnly _StaffTypeIdProperty As PropertyInfo(Of String) = _
                       RegisterProperty(Of String)(Function(c) c.StaffTypeId)
            ''' <remarks>Collection of StaffTypes to be displayed in the report</remarks>
            Public Property StaffTypeId() As String
                Get
                    Return GetProperty(_StaffTypeIdProperty)
                End Get
                Set(ByVal value As String)
                    SetProperty(_StaffTypeIdProperty, value)
                End Set
            End Property

            Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
                       RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
            ''' <summary>
            ''' Shown as a filtering parameter with the named DevExpress check editor.
            ''' </summary>
            <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering)>
            Public Property IncludeInactive() As Boolean
                Get
                    Return GetProperty(_IncludeInactiveProperty)
                End Get
                Set(value As Boolean)
                    SetProperty(_IncludeInactiveProperty, value)
                End Set
            End Property

            ''' <summary>
            ''' Forwards the selection to StaffTypeId.
            ''' </summary>
            Public Overrides WriteOnly Property SourceList As String
                Set(value As String)
                    StaffTypeId = value
                End Set
            End Property

#End Region

#Region "    Factory Methods    "

            ''' <summary>
            ''' The title "Staff Types" and the caller's template go to the base GetObject.
            ''' </summary>
            Public Shared Function GetReport(defaultTemplate As String) As StaffTypeListReportPlatform
                Return GetObject("Staff Types", defaultTemplate)
            End Function

#End Region

#Region "    Inherited Methods    "

            Public Overrides Function GetReportData() As DataSet
                Using cm As CSLA.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[StaffTypeList]")
                        ' The selected staff type ids are sent as a table parameter.
                        cmd.Parameters.AddTableParameter("@StaffTypeId", StaffTypeId)
                        ' The flag is sent as a scalar next to the selection, so both filters
                        ' reach the procedure together.
                        cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                        Return LoadDataSet(cmd, New String() {"Company", "StaffTypeList"})
                    End Using
                End Using
            End Function

#End Region

        End Class

    End Namespace


End Namespace
