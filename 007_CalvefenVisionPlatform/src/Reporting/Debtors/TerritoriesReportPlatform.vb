' Holds the criteria for a territory list report: optional territory ids, usually supplied through
' SourceList, and a flag for including inactive territories. Only the flag is exposed as a check
' box on the criteria form. GetReportData reads both values when called, sends them to the
' territories stored procedure and loads the result as two named tables.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Reporting

Namespace Reporting.Debtors

    <Serializable()> Public Class TerritoriesReportPlatform : Inherits ReportingBusinessBase(Of TerritoriesReportPlatform)

#Region " Properties and Methods ( Data Portal ) "

#Region " Criteria Properties "

        ''' <summary>
        ''' Carries no ReportParameter attribute, so no editor control is offered for it; SourceList
        ''' is the usual way it is set.
        ''' </summary>
        Private Shared ReadOnly _TerritoryIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TerritoryId)
        Public Property TerritoryId() As String
            Get
                Return GetProperty(_TerritoryIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TerritoryIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering)>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                TerritoryId = value
            End Set
        End Property

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Get the criteria object
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As TerritoriesReportPlatform
            ' Uses the fixed report name "Territories" with the caller's template; the inherited
            ' GetObject produces the instance.
            Return GetObject("Territories", defaultTemplate)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        '''  Loads the criteria's data from the database
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet

            ' Nested Using blocks dispose the command and then the manager once Return has handed
            ' back the loaded data set.
            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ConnectionManager.CreateReportCommand(manager.Connection, "[rpt].[Territories]")
                    ' The id string is passed through AddTableParameter, and IncludeInactive
                    ' follows as a plain scalar value.
                    command.Parameters.AddTableParameter("@TerritoryId", TerritoryId)
                    command.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    ' LoadDataSet is given the names "Company" and "Territory" for the results of
                    ' this command.
                    Return LoadDataSet(command, New String() {"Company", "Territory"})
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
