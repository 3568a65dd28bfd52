' Report business object for the currency list report. The caller picks currencies through
' SourceList, which stores the string in CurrencyId. IncludeInactive can be set through a check
' box shown among the filter parameters. GetReportData opens a platform connection and calls the
' [rpt].[CurrencyList] report procedure with the ids as a table parameter plus the flag, then
' returns the loaded data set. GetReport creates instances through the inherited GetObject.
Imports System.Data.SqlClient

Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Extensions

Imports Calvefen.Vision.Platform.Core.Security.Authorisation

Namespace Reporting.Common

    <Serializable()> _
    Public Class CurrencyListReportPlatform
        Inherits ReportingBusinessBase(Of CurrencyListReportPlatform)


#Region " Business Properties "

        ''' <summary>
        ''' Registered by a name string rather than a lambda, so the text "CurrencyId" must be kept
        ''' equal to the property name by hand.
        ''' </summary>
        Private Shared ReadOnly _CurrencyIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(CurrencyListReportPlatform), New PropertyInfo(Of String)("CurrencyId"))
        Public Property CurrencyId() As String
            Get
                Return GetProperty(_CurrencyIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CurrencyIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)

        ''' <summary>
        ''' Tells the report UI to show this flag as a DevExpress CheckEdit in the filtering group.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0, "")>
        Public Property IncludeInactive As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get

            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

#End Region

#Region " Report Properties "

        ''' <summary>
        ''' Write-only hook the base report uses to hand in the selected source; it is simply
        ''' another way to set CurrencyId.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                CurrencyId = value
            End Set
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Passes the fixed name Currencies and the caller's default template to the inherited
        ''' GetObject.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As CurrencyListReportPlatform
            Return GetObject("Currencies", defaultTemplate)
        End Function

#End Region

        Public Overrides Function GetReportData() As System.Data.DataSet

            Using imanager As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = ConnectionManager.CreateReportCommand(imanager.Connection, "[rpt].[CurrencyList]")
                    ' The whole CurrencyId string goes through the AddTableParameter extension as
                    ' a table parameter, so its format must be what that helper accepts.
                    command.Parameters.AddTableParameter("@CurrencyId", CurrencyId)

                    ' The flag is sent as a plain scalar value next to the table parameter.
                    command.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                    ' The names Company and CurrencyList are handed to LoadDataSet for the result
                    ' sets. Renaming either must be matched wherever those tables are read by
                    ' name.
                    Return LoadDataSet(command, New String() {"Company", "CurrencyList"})
                End Using
            End Using

        End Function

    End Class

End Namespace
