' Report business object for campaigns over a date range. It holds the selected campaign ids, a
' start and end date, an include-inactive flag and a required period choice. It implements
' IDateRange so date-range handling can reach the two dates. The constructor seeds both dates from
' the system date and runs the rules once. ValidateStartEnd is attached to both dates and linked
' by a dependency, so the start date cannot pass the end date. GetReportData passes the ids, both
' dates and the flag to the [rpt].[Campaign] report procedure and returns the loaded data set.
Imports System.Data.SqlClient

Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Extensions

Imports Calvefen.Vision.Platform.Validation

Imports Calvefen.Vision.Platform.Core.Security.Authorisation

Namespace Reporting.ContactManagement


    <Serializable()> _
    Public Class CampaignReportPlatform
        Inherits ReportingBusinessBase(Of CampaignReportPlatform)
        Implements IDateRange

#Region " Business Properties "

        ''' <summary>
        ''' Holds the selected campaigns as one string, filled through SourceList.
        ''' </summary>
        Private Shared ReadOnly _CampaignIdProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CampaignId)
        Public Property CampaignId() As String
            Get
                Return GetProperty(_CampaignIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CampaignIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registered by lambda, so the name stays tied to the property at compile time.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' Shown as a DevExpress CheckEdit among the filtering parameters.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 2, "")>
        Public Property IncludeInactive As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get

            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.PeriodChoice)
        <Required()>
        Public Overloads Property PeriodChoice() As DateChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As DateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

#End Region

#Region " Report Properties "

        ''' <summary>
        ''' Base report's hook for the chosen source; it only stores the value in CampaignId.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                CampaignId = value
            End Set
        End Property

        Private Overloads Property Choice As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As FinancialPeriodAndDateChoice)
                Throw New NotImplementedException()
            End Set
        End Property

#End Region

#Region " Override Methods "

        ''' <summary>
        ''' While IsSerialized is true, every property is reported writable regardless of the base
        ''' authorisation check. Otherwise the base decides for each property.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If IsSerialized Then
                Return True
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

        ''' <summary>
        ''' Base rules are registered first, then the date-range rules are added on top.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The same rule is attached to both dates, so editing either one re-evaluates the
            ' range.
            ValidationRules.AddRule(Of CampaignReportPlatform)(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddRule(Of CampaignReportPlatform)(AddressOf ValidateStartEnd, _EndDateProperty)
            ' Marks StartDate as dependent on EndDate. When EndDate changes, the rules on
            ' StartDate run too, so a broken-rule message left on StartDate clears once the range
            ' is valid again.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

        End Sub

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Shared rule method that CSLA calls with the object being checked; returning False
        ''' together with a Description marks the rule as broken.
        ''' </summary>
        Private Shared Function ValidateStartEnd(target As CampaignReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
            ' The comparison is strict, so equal dates are accepted. A start and end on the same
            ' day passes; a start one day after the end fails with the message below.
            If (target.StartDate > target.EndDate) Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' LoadProperty sets the dates without running rules, so CheckRules is called afterwards to
        ''' evaluate the initial state. With both dates equal, the range rule starts out valid.
        ''' </summary>
        Public Sub New()

            ' must have parameterless constructor
            LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Passes the fixed name Campaigns and the caller's default template to the inherited
        ''' GetObject.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As CampaignReportPlatform
            Return GetObject("Campaigns", defaultTemplate)
        End Function

#End Region

        ''' <summary>
        ''' Opens a platform connection and builds the report command through CreateReportCommand;
        ''' both are disposed when the data set has been loaded.
        ''' </summary>
        Public Overrides Function GetReportData() As System.Data.DataSet

            Using imanager As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = ConnectionManager.CreateReportCommand(imanager.Connection, "[rpt].[Campaign]")

                    ' The campaign ids go as a table parameter, while the dates and flag below go
                    ' as scalar values.
                    command.Parameters.AddTableParameter("@CampaignId", CampaignId.ToString)
                    command.Parameters.AddWithValue("@StartDate", StartDate)
                    command.Parameters.AddWithValue("@EndDate", EndDate)
                    command.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                    ' The result sets are named Company and Campaign; anything reading them by
                    ' name depends on these.
                    Return LoadDataSet(command, New String() {"Company", "Campaign"})
                End Using
            End Using

        End Function

    End Class

End Namespace
