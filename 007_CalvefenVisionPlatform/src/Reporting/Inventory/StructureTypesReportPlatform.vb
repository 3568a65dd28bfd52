' Describes the Structure Types list report. The structure type selection arrives as a string
' through the SourceList override and is kept in StructureTypeId, while a single check box
' controls inactive rows. GetReportData sends both values to [rpt].[StructureTypes] over a
' platform company connection and returns a DataSet named Company and StructureTypes. No
' constructor is declared here, so no defaults are loaded.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Inventory
    <Serializable()> _
    Public Class StructureTypesReportPlatform : Inherits ReportingBusinessBase(Of StructureTypesReportPlatform)

#Region " Business Properties and Methods "

#Region " Properties "

        ''' <summary>
        ''' This property is registered by explicit type and name, and has no ReportParameter
        ''' attribute. SourceList is the path that fills it.
        ''' </summary>
        Private Shared ReadOnly _StructureTypeIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(StructureTypesReportPlatform), New PropertyInfo(Of String)("StructureTypeId"))
        Public Property StructureTypeId() As String
            Get
                Return GetProperty(_StructureTypeIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_StructureTypeIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' This is the only user-facing filter, so it takes position 0 in the Filtering category.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0, "")> _
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                Me.StructureTypeId = value
            End Set
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Passes "Structure Types" and the caller's template to the shared GetObject and returns
        ''' its result.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As StructureTypesReportPlatform
            Return ReportingBusinessBase(Of StructureTypesReportPlatform).GetObject("Structure Types", defaultTemplate)
        End Function

#End Region

#End Region

#Region " Reporting Overrides "

        ''' <summary>
        ''' Retrieve the <see cref="DataSet"/> that represents the information that will
        ''' be included in this report.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            ' The Using blocks close the command and the company connection whether LoadDataSet
            ' returns or throws.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = Core.Data.ConnectionManager.CreateReportCommand(ctx.Connection, "[rpt].[StructureTypes]")
                    ' The ID list goes in as a table parameter, while the flag below is a plain
                    ' value.
                    cmd.Parameters.AddTableParameter("@StructureTypeId", Me.StructureTypeId)
                    cmd.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)
                    Return LoadDataSet(cmd, "Company", "StructureTypes")
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
