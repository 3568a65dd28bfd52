' Describes the Assemblies inventory report. Its filter and sort settings are registered
' properties, and the constructor loads their defaults. GetReportData sends the filters to the
' [rpt].[Assembly] stored procedure and returns the resulting DataSet. A caller gets an instance
' through GetReport, may push an assembly list in through SourceList, adjusts the filters, and
' then calls GetReportData. Each ReportParameter attribute names an editor control, a category, a
' position and, for the ID lists, a SQL lookup that turns the chosen IDs into a comma-separated
' code string.
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Inventory

    <Serializable()> _
    Public Class AssemblyReportPlatform : Inherits ReportingBusinessBase(Of AssemblyReportPlatform)

#Region " Business Properties and Methods "

#Region " Properties "

        ''' <summary>
        ''' This property is registered with an explicit type and name string rather than a lambda.
        ''' It has no ReportParameter attribute, so it gets no editor of its own; SourceList writes
        ''' into it.
        ''' </summary>
        Private Shared ReadOnly _AssemblyIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(AssemblyReportPlatform), New PropertyInfo(Of String)("AssemblyId"))
        Public Property AssemblyId() As String
            Get
                Return GetProperty(_AssemblyIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AssemblyIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        <Required, ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 0, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output")> _
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        ''' <summary>
        ''' This uses the same code-list lookup as Groups, run over [cm].[SortCode]. Its index 1
        ''' falls between Groups at 0 and IncludeInactive at 2 in the Filtering category.
        ''' </summary>
        <Required, ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' The empty last argument supplies no lookup SQL, since a Boolean needs no ID-to-code
        ''' translation.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 2, "")> _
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
                Me.AssemblyId = value
            End Set
        End Property


        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of AssemblyPartsListReportSortOrder) = RegisterProperty(Of AssemblyPartsListReportSortOrder)(Function(c) c.SortOrder)
        ''' <summary>
        ''' This attribute form also passes the enum type so the lookup editor has the members to
        ''' offer. Its index 0 is counted within the Sorting category, separately from the filters.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(AssemblyPartsListReportSortOrder), 0, "")> _
        Public Property SortOrder() As AssemblyPartsListReportSortOrder
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(ByVal value As AssemblyPartsListReportSortOrder)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludedPictures As PropertyInfo(Of IncludedPictureType) = RegisterProperty(Of IncludedPictureType)(Function(c) c.IncludedPictures)
        Public Property IncludedPictures As IncludedPictureType
            Get
                Return Me.GetProperty(_IncludedPictures)
            End Get
            Set(value As IncludedPictureType)
                SetProperty(_IncludedPictures, value)
            End Set
        End Property


        ''' <summary>
        ''' Members start at 1, so 0 has no name. The constructor seeds Code, so a new report starts
        ''' on a named member.
        ''' </summary>
        Public Enum AssemblyPartsListReportSortOrder
            Code = 1
            [Group] = 2
            SortCode = 3
            Description = 4
        End Enum

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Passes the fixed report name "Assemblies" and the caller's template to the base class's
        ''' shared GetObject, and returns the instance it produces.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As AssemblyReportPlatform
            Return ReportingBusinessBase(Of AssemblyReportPlatform).GetObject("Assemblies", defaultTemplate)
        End Function


#End Region

#End Region

#Region " Constructors "

        Public Sub New()
            ' LoadProperty seeds each ID-list property with "-2". GetReportData sends that value
            ' unchanged unless a caller replaces it.
            Me.LoadProperty(_AssemblyIdProperty, "-2")
            Me.LoadProperty(_GroupsProperty, "-2")
            Me.LoadProperty(_SortCodesProperty, "-2")
            Me.LoadProperty(_IncludeInactiveProperty, False)
            Me.LoadProperty(_SortOrderProperty, AssemblyPartsListReportSortOrder.Code)
            Me.LoadProperty(_IncludedPictures, IncludedPictureType.None)

            ' The rules run once, after every default is loaded, so the Required checks on Groups
            ' and SortCodes see the seeded "-2" values.
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Reporting Overrides "

        ''' <summary>
        ''' Retrieve the <see cref="DataSet"/> that represents the information that will
        ''' be included in this report.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            ' The nested Using blocks dispose the command and then the company connection, even
            ' though the Return leaves from inside them or LoadDataSet throws.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = Core.Data.ConnectionManager.CreateReportCommand(ctx.Connection, "[rpt].[Assembly]")
                    ' The three ID-list strings go through AddTableParameter, while the Boolean
                    ' and the picture enum go through AddWithValue as single values.
                    cmd.Parameters.AddTableParameter("@AssemblyId", Me.AssemblyId)
                    cmd.Parameters.AddTableParameter("@GroupId", Me.Groups)
                    cmd.Parameters.AddTableParameter("@SortCodeId", Me.SortCodes)
                    cmd.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)
                    cmd.Parameters.AddWithValue("@IncludedPictures", Me.IncludedPictures)
                    Return LoadDataSet(cmd, "Company", "Assembly", "Component", "ProductPicture")
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
