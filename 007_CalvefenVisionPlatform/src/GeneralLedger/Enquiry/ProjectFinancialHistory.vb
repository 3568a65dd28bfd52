' Fetches a project's financial enquiry results as a raw DataSet keyed by the project id.
' GetObject sends the id to the data portal, and DataPortal_Fetch stores the id and fills the
' DataSet from a stored procedure; the object is read-only afterwards. CanAccess lets callers
' check the current user's permission before fetching.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Imports Calvefen.Vision.Platform.Security

Namespace GeneralLedger.Enquiry

  <Serializable()> _
  Public Class ProjectFinancialHistory
    Inherits CalvefenReadOnlyBase(Of ProjectFinancialHistory)


#Region " Business Properties & Methods "

    ' declare _ProjectIdProperty and override read only Id
    Private Shared ReadOnly _ProjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ProjectFinancialHistory) c.ProjectId)

    ' override Id

    Public Overrides ReadOnly Property Id As Integer
      Get
        ' Id mirrors ProjectId, so both come from the single stored property.
        Return ProjectId
      End Get
    End Property

    Public ReadOnly Property ProjectId() As Integer
      Get
        Return GetProperty(_ProjectIdProperty)
      End Get
    End Property

    Protected Shared ReadOnly _DataProperty As PropertyInfo(Of System.Data.DataSet) = _
     RegisterProperty(Of System.Data.DataSet)(Function(c As ProjectFinancialHistory) c.Data)

    Public ReadOnly Property Data() As System.Data.DataSet
      Get
        Return GetProperty(_DataProperty)
      End Get
    End Property

#End Region

#Region " Authorization Rules "

    Public Shared Function CanAccess() As Boolean
      ' Permission is looked up by the full type name of this class.
      Return Principal.CurrentPrincipal.CanAccessObject(GetType(ProjectFinancialHistory).FullName)
    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
      ' require use of factory methods.
    End Sub

    Public Shared Function GetObject(Id As Integer) As ProjectFinancialHistory
      Return DataPortal.Fetch(Of ProjectFinancialHistory)(New SingleCriteria(Of Project, Integer)(Id))
    End Function

#Region " Data Access "

    ''' <summary>
    ''' Load a Project
    ''' </summary>
    ''' <param name="criteria">Single criteria based upon the Project Id</param>
    ''' <remarks></remarks>
    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of Project, Integer))

      LoadProperty(_ProjectIdProperty, criteria.Value)

      Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cm As SqlClient.SqlCommand = Core.Data.ConnectionManager.CreateAnalyticCommand(cn.Connection)
          With cm
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[gl].[getProjectFinancialEnquiry]"

            .Parameters.AddWithValue("@ProjectId", criteria.Value)
            Dim ds As New DataSet()
            Using da As New SqlClient.SqlDataAdapter(cm)
              ' Passthrough keeps the result's own table and column names, and Fill creates one
              ' table for each result set the procedure returns.
              da.MissingMappingAction = MissingMappingAction.Passthrough
              da.Fill(ds)


            End Using

            ' The DataSet is stored as it is and callers read its tables directly; when the
            ' procedure returns no rows, the DataSet is still stored, with empty tables or none.
            LoadProperty(_DataProperty, ds)

          End With
        End Using
      End Using
    End Sub
#End Region

#End Region

  End Class

End Namespace
