' Represents one line of a job budget: a cost and a revenue for a job stage and job cost centre
' pair, loaded from a data reader and saved through a stored procedure. Validation rules keep
' cost, revenue and markup percentage consistent. Editing cost or markup recomputes revenue, and
' editing revenue recomputes markup. Each rule writes its result with LoadProperty, so the write
' does not set off the other rule. Markup is never read from the data; it is derived from cost and
' revenue on load. Both insert and update go through one merge procedure that writes the line's id
' back.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports System.Data.SqlClient

Namespace JobCosting

    <Serializable()>
    Public NotInheritable Class JobBudgetLine
        Inherits CalvefenGeneralBusinessBase(Of JobBudgetLine)

#Region "Properties"

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobStageIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.JobStageId)
        Public ReadOnly Property JobStageId() As Integer
            Get
                Return GetProperty(_JobStageIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StageIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StageId)
        Public ReadOnly Property StageId() As Integer
            Get
                Return GetProperty(_StageIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StageCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StageCode)
        Public ReadOnly Property StageCode() As String
            Get
                Return GetProperty(_StageCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _StageDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StageDescription)
        Public ReadOnly Property StageDescription() As String
            Get
                Return GetProperty(_StageDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gives a display text of code and description, so code "S1" with description "Design"
        ''' gives "S1 (Design)". In VB, a Nothing code also compares equal to String.Empty, so a
        ''' missing code gives an empty string, not " ()".
        ''' </summary>
        Public ReadOnly Property Stage As String
            Get
                If Me.StageCode = String.Empty Then
                    Return String.Empty
                Else
                    Return String.Format("{0} ({1})", Me.StageCode, Me.StageDescription)
                End If
            End Get
        End Property

        Private Shared ReadOnly _JobCostCentreIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.JobCostCentreId)
        Public ReadOnly Property JobCostCentreId() As Integer
            Get
                Return GetProperty(_JobCostCentreIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCentreIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCentreId)
        Public ReadOnly Property CostCentreId() As Integer
            Get
                Return GetProperty(_CostCentreIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCentreCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCentreCode)
        Public ReadOnly Property CostCentreCode() As String
            Get
                Return GetProperty(_CostCentreCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCentreDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCentreDescription)
        Public ReadOnly Property CostCentreDescription() As String
            Get
                Return GetProperty(_CostCentreDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Builds the same "code (description)" display text as Stage, using the cost centre
        ''' fields, and is empty when there is no code.
        ''' </summary>
        Public ReadOnly Property CostCentre As String
            Get
                If Me.CostCentreCode = String.Empty Then
                    Return String.Empty
                Else
                    Return String.Format("{0} ({1})", Me.CostCentreCode, Me.CostCentreDescription)
                End If
            End Get
        End Property

        Private Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Cost)
        <Range(Decimal.MinValue, Decimal.MaxValue)>
        Public Property Cost() As Decimal
            Get
                Return GetProperty(_CostProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounds to the currency's decimal places with midpoints away from zero. With 2
                ' decimals, 10.125 is stored as 10.13.
                SetProperty(_CostProperty, Decimal.Round(value, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _RevenueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Revenue)
        <Range(Decimal.MinValue, Decimal.MaxValue)>
        Public Property Revenue() As Decimal
            Get
                Return GetProperty(_RevenueProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_RevenueProperty, Decimal.Round(value, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _MarkupPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MarkupPercentage)
        ''' <summary>
        ''' A floor of -100 percent means that, for a positive cost, the derived revenue cannot go
        ''' below zero.
        ''' </summary>
        <Range(-100, Decimal.MaxValue)>
        Public Property MarkupPercentage() As Decimal
            Get
                Return GetProperty(_MarkupPercentageProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Markup is held to 2 decimal places no matter what currency precision is in use.
                SetProperty(_MarkupPercentageProperty, Decimal.Round(value, 2, MidpointRounding.AwayFromZero))
            End Set
        End Property

#End Region

#Region "Business Methods"

        ''' <summary>
        ''' Cost and markup share one rule, since a change to either one recomputes revenue. Revenue
        ''' has its own rule, which recomputes markup instead.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of JobBudgetLine)(AddressOf MarkupOrCostEdited, _CostProperty)
            ValidationRules.AddRule(Of JobBudgetLine)(AddressOf MarkupOrCostEdited, _MarkupPercentageProperty)
            ValidationRules.AddRule(Of JobBudgetLine)(AddressOf RevenueEdited, _RevenueProperty)
        End Sub

        Private Shared Function MarkupOrCostEdited(ByVal target As JobBudgetLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Values are only worked out again in the Normal rule state. Otherwise the rule
            ' passes and changes nothing.
            If target.RuleState <> ValidationRuleState.Normal Then Return True

            ' Revenue = Cost × (1 + markup/100), rounded to currency decimals. For example, cost
            ' 200 with markup 15 gives 230. LoadProperty is used so RevenueEdited does not then
            ' run and overwrite the markup the user just entered.
            target.LoadProperty(_RevenueProperty, Decimal.Round(target.Cost * (1 + (target.MarkupPercentage / 100)), UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            Return True
        End Function

        Private Shared Function RevenueEdited(ByVal target As JobBudgetLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.Normal Then Return True

            ' Markup = (revenue / cost − 1) × 100, rounded to 2 places. Cost 300 with revenue 400
            ' gives 33.33. A zero cost yields 0 rather than dividing by zero.
            target.LoadProperty(_MarkupPercentageProperty, Decimal.Round(If(target.Cost = 0, 0, ((target.Revenue / target.Cost) - 1) * 100), 2, MidpointRounding.AwayFromZero))
            Return True
        End Function

#End Region

#Region "DataPortal"

        Private Sub New()
            ' Set in the only constructor, so it applies both to lines created here and to lines
            ' fetched from the data.
            MyBase.DisableIEditableObject = True
        End Sub
        ''' <summary>
        ''' A JobBudgetId of zero sends the row to CreateChild, so the line is treated as new and is
        ''' inserted on save. Any other value sends it to FetchChild, which keeps the stored id.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As JobBudgetLine
            If dr.GetInteger("JobBudgetId") = 0 Then
                ' Design time job does not exist yet so need to create the line.
                Return DataPortal.CreateChild(Of JobBudgetLine)(dr)
            Else
                Return DataPortal.FetchChild(Of JobBudgetLine)(dr)
            End If
        End Function

        ''' <summary>
        ''' The id must be set before OnFetch and the base create run, so that every later step sees
        ''' the temporary id.
        ''' </summary>
        Protected Sub Child_Create(edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, GetNextId()) ' must do this here so that we get a new temp-id to work with
            OnFetch(edr)
            MyBase.Child_Create()
        End Sub
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            ' A fetched line keeps the id it already has in the database.
            LoadProperty(_IdProperty, edr.GetInteger("JobBudgetId"))
            OnFetch(edr)
        End Sub
        ''' <summary>
        ''' Shared by both the create and fetch paths. LoadProperty sets values without running the
        ''' rules above.
        ''' </summary>
        Private Sub OnFetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_JobCostCentreIdProperty, .GetInteger("JobCostCentreId"))
                LoadProperty(_CostCentreIdProperty, .GetInteger("CostCentreId"))
                LoadProperty(_CostCentreCodeProperty, .GetString("CostCentreCode"))
                LoadProperty(_CostCentreDescriptionProperty, .GetString("CostCentreDescription"))

                LoadProperty(_JobStageIdProperty, .GetInteger("JobStageId"))
                LoadProperty(_StageIdProperty, .GetInteger("StageId"))
                LoadProperty(_StageCodeProperty, .GetString("StageCode"))
                LoadProperty(_StageDescriptionProperty, .GetString("StageDescription"))

                LoadProperty(_CostProperty, .GetDecimal("Cost"))
                LoadProperty(_RevenueProperty, .GetDecimal("Revenue"))
                ' Markup must be derived after Cost and Revenue are loaded, because it reads both
                ' through the properties. It uses the same formula as RevenueEdited, so cost 0
                ' gives 0.
                LoadProperty(_MarkupPercentageProperty, Decimal.Round(If(Me.Cost = 0, 0, ((Me.Revenue / Me.Cost) - 1) * 100), 2, MidpointRounding.AwayFromZero))
            End With
        End Sub

        ''' <summary>
        ''' Insert and update take the same path because the stored procedure merges the row.
        ''' </summary>
        Private Sub Child_Insert(parent As JobBudget)
            DoInsertUpdate(parent)
        End Sub
        Private Sub Child_Update(parent As JobBudget)
            DoInsertUpdate(parent)
        End Sub
        Private Sub Child_DeleteSelf(parent As JobBudget)
            ' A line can never be persisted as deleted. Any save that includes a removed existing
            ' line fails here.
            Throw New NotSupportedException("Job budget lines cannot be deleted")
        End Sub

        Private Sub DoInsertUpdate(parent As JobBudget)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[MergeJobBudget]"

                    ' The id is passed in and out. A created line sends its temporary id, and the
                    ' value the procedure leaves in this parameter is loaded back, so later saves
                    ' carry the stored id.
                    Dim id As SqlParameter = New SqlParameter("@JobBudgetId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Me.Id}
                    With cmd
                        .Parameters.Add(id)
                        ' Only cost and revenue are written. Markup is rebuilt from them on the
                        ' next load.
                        .Parameters.AddWithValue("@JobId", parent.Id)
                        .Parameters.AddWithValue("@JobCostCentreId", Me.JobCostCentreId)
                        .Parameters.AddWithValue("@JobStageId", Me.JobStageId)
                        .Parameters.AddWithValue("@Cost", Me.Cost)
                        .Parameters.AddWithValue("@Revenue", Me.Revenue)
                        .ExecuteNonQuery()
                    End With

                    LoadProperty(_IdProperty, Convert.ToInt32(id.Value))
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
