' Builds the Stocktakes report from a single filter, the selected stocktake ids. GetReportData
' sends those ids to [rpt].[StocktakeList], and SourceList can also set them. The result is loaded
' as four named tables, and GetParameters supplies an empty dictionary instead of the base
' parameters.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Inventory

  <Serializable()>
  Public Class StocktakeListReportPlatform
    Inherits ReportingBusinessBase(Of StocktakeListReportPlatform)

#Region " Business Properties "

    ' StocktakeId
    Private Shared ReadOnly _StocktakeIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(StocktakeListReportPlatform), New PropertyInfo(Of String)("StocktakeId"))
    ''' <summary>
    ''' The backing field is registered under the name StocktakeId, while the public property is
    ''' Stocktakes. The lookup query joins stocktake numbers into an NVARCHAR(MAX) string. The
    ''' constructor loads no default here, unlike the "-2" filters in the other reports.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.StocktakeCheckedComboBoxEdit",
      ParameterControlCategory.Filtering, 0,
      "DECLARE @Output NVARCHAR(MAX) SELECT @Output = COALESCE(@Output +',', '') + [StocktakeNumber] FROM [ic].[Stocktake] WHERE [StocktakeId] IN ({0});SELECT @Output")>
    Public Property Stocktakes() As String
      Get
        Return GetProperty(_StocktakeIdProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_StocktakeIdProperty, value)
      End Set
    End Property
#End Region

#Region " Overrides "

    ''' <summary>
    ''' Writes pass through the Stocktakes setter, so SetProperty rules and change handling apply.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList As String
      Set(ByVal value As String)
        Me.Stocktakes = value
      End Set
    End Property

#End Region

#Region " Constructors "

    Public Sub New()
      Me.ValidationRules.CheckRules()
    End Sub

#End Region

#Region " Shared Functions "

    Public Shared Function GetReport(defaultTemplate As String) As StocktakeListReportPlatform
      Return ReportingBusinessBase(Of StocktakeListReportPlatform).GetObject("Stocktakes", defaultTemplate)
    End Function

#End Region

#Region " Overrides "

    Public Overrides Function GetReportData() As DataSet
      Using sqlConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using command = ConnectionManager.CreateReportCommand(sqlConnection.Connection, "[rpt].[StocktakeList]")
          command.Parameters.AddTableParameter(
            "@StocktakeId", Me.Stocktakes)

          ' Result sets map in order to Company, Stocktake, SerialNumberList and LotNumberList.
          Return MyBase.LoadDataSet(
            command, {"Company", "Stocktake", "SerialNumberList", "LotNumberList"})

        End Using
      End Using
    End Function

    ''' <summary>
    ''' Returns a new empty dictionary without calling the base, so no base parameters reach this
    ''' report.
    ''' </summary>
    Public Overrides Function GetParameters() As Dictionary(Of String, Object)
      Return New Dictionary(Of String, Object)
    End Function

#End Region

  End Class

End Namespace
