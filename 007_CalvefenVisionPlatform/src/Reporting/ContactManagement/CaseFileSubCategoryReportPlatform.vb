' Report business object for case file sub-categories. The chosen sub-category ids arrive through
' SourceList into CaseFileSubCategoryId. IncludeInactive is offered as a check box among the
' filter parameters. GetReportData opens a platform connection and runs the
' [rpt].[CaseFileSubCategory] report procedure with the ids as a table parameter and the flag as a
' scalar, then returns the loaded data set. GetReport creates instances through the inherited
' GetObject.
Imports System.Data.SqlClient

Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Extensions

Imports Calvefen.Vision.Platform.Core.Security.Authorisation

Namespace Reporting.ContactManagement


    <Serializable()> _
    Public Class CaseFileSubCategoryReportPlatform
        Inherits ReportingBusinessBase(Of CaseFileSubCategoryReportPlatform)

#Region " Business Properties "

        ''' <summary>
        ''' Registered by lambda, so the registered name follows the property at compile time
        ''' instead of relying on a typed string.
        ''' </summary>
        Private Shared ReadOnly _CaseFileSubCategoryIdProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CaseFileSubCategoryId)
        Public Property CaseFileSubCategoryId() As String
            Get
                Return GetProperty(_CaseFileSubCategoryIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CaseFileSubCategoryIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' Shown as a DevExpress CheckEdit in the filtering group.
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
        ''' Base report's hook for the selected sources; it only stores the value in
        ''' CaseFileSubCategoryId.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                CaseFileSubCategoryId = value
            End Set
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Runs the rules once at construction so the broken-rule state is current before any edit.
        ''' This class registers no rules of its own, so only rules from the base apply.
        ''' </summary>
        Public Sub New()

            ' must have parameterless constructor
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Passes the fixed name "Case File Sub Categories" and the caller's default template to
        ''' the inherited GetObject.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As CaseFileSubCategoryReportPlatform
            Return GetObject("Case File Sub Categories", defaultTemplate)
        End Function

#End Region

        ''' <summary>
        ''' The connection and command are both disposed after LoadDataSet returns, so the data set
        ''' must be fully loaded inside these blocks.
        ''' </summary>
        Public Overrides Function GetReportData() As System.Data.DataSet

            Using imanager As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = ConnectionManager.CreateReportCommand(imanager.Connection, "[rpt].[CaseFileSubCategory]")

                    ' The ids string goes unchanged to the AddTableParameter extension as a table
                    ' parameter.
                    command.Parameters.AddTableParameter("@CaseFileSubCategoryId", CaseFileSubCategoryId)
                    command.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                    ' The result sets are named Company and CaseFileSubCategory; anything reading
                    ' them by name depends on these.
                    Return LoadDataSet(command, New String() {"Company", "CaseFileSubCategory"})
                End Using
            End Using

        End Function

    End Class

End Namespace
