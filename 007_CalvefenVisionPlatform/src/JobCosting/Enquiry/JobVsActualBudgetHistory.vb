' Loads one job's actual-versus-budget figures as an untyped DataSet for read-only display.
' GetObject wraps the id in criteria and calls the data portal, which runs DataPortal_Fetch. That
' method queries the enquiry view for rows matching the job id and stores the filled DataSet.
' CanAccess checks the current principal's access to this type by its full name. It is separate
' from fetching, so callers check it before calling GetObject.
Imports System.Data.SqlClient
Imports System.Transactions
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.ComponentModel.DataAnnotations

Namespace JobCosting.Enquiry

    <Serializable()> _
    Public Class JobVsActualBudgetHistory
        Inherits CalvefenReadOnlyBase(Of JobVsActualBudgetHistory)

#Region " Business Methods "

#Region "Properties"

        Private Shared ReadOnly _JobIdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.JobId)

        Public ReadOnly Property JobId() As Integer
            Get
                Return GetProperty(_JobIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DataProperty As PropertyInfo(Of DataSet) = _
            RegisterProperty(Of DataSet)(Function(c) (c.Data))

        Public ReadOnly Property Data() As DataSet
            Get
                Return GetProperty(_DataProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Factory Methods "

        Public Shared Function GetObject(ByVal Id As Integer) As JobVsActualBudgetHistory
            ' The criteria are keyed on the Job type with an Integer value. DataPortal_Fetch must
            ' accept exactly that criteria type for the data portal to route here.
            Return DataPortal.Fetch(Of JobVsActualBudgetHistory)(New SingleCriteria(Of Job, Integer)(Id))
        End Function

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return Me.JobId
            End Get
        End Property

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Job, Integer))

            LoadProperty(_JobIdProperty, criteria.Value)

            Using mainConnection As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using mainCommand As SqlCommand = ConnectionManager.CreateAnalyticCommand(mainConnection.Connection)

                    mainCommand.CommandType = CommandType.Text
                    ' criteria.Value is an Integer and is formatted as a plain number. For
                    ' example, id 42 produces a filter of JobId = 42.
                    Dim sql As String = String.Format("SELECT * FROM {0} WHERE JobId = {1}", "[jc].[JobActualVsBudgetEnquiry] ", criteria.Value)
                    mainCommand.CommandText = sql

                    Dim mainData As DataSet = New DataSet()

                    Using mainAdapter As SqlDataAdapter = New SqlDataAdapter(mainCommand)
                        ' Passthrough keeps the view's column names as the DataTable column names,
                        ' since no table mappings are defined.
                        mainAdapter.MissingMappingAction = MissingMappingAction.Passthrough
                        mainAdapter.Fill(mainData)
                    End Using

                    ' If the job has no matching rows, the DataSet still holds a table, but with
                    ' zero rows.
                    LoadProperty(Of DataSet)(_DataProperty, mainData)

                End Using

            End Using

        End Sub

#End Region

        Public Shared Function CanAccess() As Boolean

            ' The permission is looked up by the type's full name, so renaming or moving the class
            ' changes the key that is checked.
            Return Principal.CurrentPrincipal().CanAccessObject(GetType(JobVsActualBudgetHistory).FullName)

        End Function

    End Class

End Namespace
