' Defines two report objects that follow the same pattern. Each holds a string selection of ids,
' sends it as a table parameter to a stored procedure in the rpt schema, and loads the named
' result tables into a DataSet. SourceList only forwards the selection to the id property that
' GetReportData reads, so it must be set before the data is fetched. The delivery method report
' sends only the selection, and the contract type report also sends IncludeInactive.
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting

    Namespace Common

        <Serializable()> _
        Public Class DeliveryMethodListReportPlatform : Inherits ReportingBusinessBase(Of DeliveryMethodListReportPlatform)
#Region "    Business Properties and Methods    "

            ''' <summary>
            ''' Registered from a lambda, so the registered name follows DeliveryMethodId.
            ''' </summary>
            Private Shared ReadOnly _DeliveryMethodIdProperty As PropertyInfo(Of String) = _
                       RegisterProperty(Of String)(Function(c) c.DeliveryMethodId)
            ''' <remarks>Collection of delivery methods to be displayed in the report</remarks>
            Public Property DeliveryMethodId() As String
                Get
                    Return GetProperty(_DeliveryMethodIdProperty)
                End Get
                Set(ByVal value As String)
                    SetProperty(_DeliveryMethodIdProperty, value)
                End Set
            End Property

            ''' <summary>
            ''' Forwards the selection from the base type's member to DeliveryMethodId.
            ''' </summary>
            Public Overrides WriteOnly Property SourceList As String
                Set(value As String)
                    DeliveryMethodId = value
                End Set
            End Property

#End Region

#Region "    Factory Methods    "

            ''' <summary>
            ''' Passes the title "Delivery Methods" and the caller's default template to the base
            ''' GetObject, which creates the instance.
            ''' </summary>
            Public Shared Function GetReport(defaultTemplate As String) As DeliveryMethodListReportPlatform
                Return GetObject("Delivery Methods", defaultTemplate)
            End Function

#End Region

#Region "    Inherited Methods    "

            Public Overrides Function GetReportData() As DataSet
                ' Returning inside the Using blocks still disposes the command and the connection
                ' manager after LoadDataSet has produced its result.
                Using cm As CSLA.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[DeliveryMethodList]")
                        ' The selected ids go as a table parameter through the AddTableParameter
                        ' extension.
                        cmd.Parameters.AddTableParameter("@DeliveryMethodId", DeliveryMethodId)
                        ' The DataSet is expected to hold two tables, Company and DeliveryMethod.
                        Return LoadDataSet(cmd, New String() {"Company", "DeliveryMethod"})
                    End Using
                End Using
            End Function

#End Region

        End Class

        <Serializable()>
        Public Class ContractTypeListReportPlatform : Inherits ReportingBusinessBase(Of ContractTypeListReportPlatform)
#Region "    Business Properties and Methods    "

            ''' <summary>
            ''' The lambda registration keeps the name in step with ContractTypeId.
            ''' </summary>
            Private Shared ReadOnly _ContractTypeIdProperty As PropertyInfo(Of String) = _
                       RegisterProperty(Of String)(Function(c) c.ContractTypeId)
            ''' <remarks>Collection of Contract Types to be displayed in the report</remarks>
            Public Property ContractTypeId() As String
                Get
                    Return GetProperty(_ContractTypeIdProperty)
                End Get
                Set(ByVal value As String)
                    SetProperty(_ContractTypeIdProperty, value)
                End Set
            End Property

            Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
                       RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
            ''' <summary>
            ''' Marks the flag as a filtering report parameter and names the DevExpress check editor
            ''' type as its control.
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

            Public Overrides WriteOnly Property SourceList As String
                Set(value As String)
                    ' Forwards the selection to ContractTypeId.
                    ContractTypeId = value
                End Set
            End Property

#End Region

#Region "    Factory Methods    "

            ''' <summary>
            ''' The title "Contract Types" and the caller's template go to the base GetObject.
            ''' </summary>
            Public Shared Function GetReport(defaultTemplate As String) As ContractTypeListReportPlatform
                Return GetObject("Contract Types", defaultTemplate)
            End Function

#End Region

#Region "    Inherited Methods    "

            Public Overrides Function GetReportData() As DataSet
                Using cm As CSLA.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ContractTypeList]")
                        ' The selected contract type ids are sent as a table parameter.
                        cmd.Parameters.AddTableParameter("@ContractTypeId", ContractTypeId)
                        ' The flag is sent as a scalar next to the selection.
                        cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                        ' Two tables are named, Company and ContractTypeList.
                        Return LoadDataSet(cmd, New String() {"Company", "ContractTypeList"})
                    End Using
                End Using
            End Function

#End Region
        End Class

    End Namespace


End Namespace
