' Represents one job row offered to the job mass update: a read-only snapshot of the job's code,
' description, lookup ids, five markups and active flag, plus an editable Include flag that marks
' whether the row is selected. Instances are made only through GetObject, which passes the current
' reader row through the CSLA data portal to Child_Fetch, and the list class calls it once per
' row. Include starts True for every row. The single validation rule, on the active flag, clears
' Include when InactiveDeleteRule refuses to let the job be made inactive.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.MassUpdate
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions.SqlParameterExtensions

Namespace JobCosting.MassUpdate

    <Serializable()>
    Public Class JobSourceDetail

        Inherits CalvefenGeneralBusinessBase(Of JobSourceDetail)
        Implements ISourceDetail

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Code"))
        Public ReadOnly Property Code As String Implements ISourceDetail.Code
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Description"))
        Public ReadOnly Property Description As String Implements ISourceDetail.Description
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property


        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
        Public Overrides ReadOnly Property Id As Integer Implements ISourceDetail.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("Include"))
        ''' <summary>
        ''' This is the only property with a setter; Child_Fetch loads it as True, and
        ''' CanMakeRecordInactive sets it to False when its check fails.
        ''' </summary>
        Public Property Include As Boolean Implements ISourceDetail.Include
            Get
                Return GetProperty(_IncludeProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Group"))
        ''' <summary>
        ''' Group, SortCode, Priority, Status and TaxCode each carry a MassUpdateParameter attribute
        ''' naming a lookup editor type, while the five markups and Active carry none.
        ''' </summary>
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.JobGroupLookUpEdit")>
        Public ReadOnly Property Group As Integer
            Get
                Return GetProperty(_GroupProperty)
            End Get
        End Property

        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("SortCode"))
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.SortCodeLookupEdit")>
        Public ReadOnly Property SortCode As Integer
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Priority"))
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.PriorityLookUpEdit")>
        Public ReadOnly Property Priority As Integer
            Get
                Return GetProperty(_PriorityProperty)
            End Get
        End Property

        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Status"))
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.StatusLookUpEdit")>
        Public ReadOnly Property Status As Integer
            Get
                Return GetProperty(_StatusProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("TaxCode"))
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.TaxCodeLookupEdit")>
        Public ReadOnly Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _LabourMarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("LabourMarkup"))
        Public ReadOnly Property LabourMarkup As Decimal
            Get
                Return GetProperty(_LabourMarkupProperty)
            End Get
        End Property
        Private Shared ReadOnly _MaterialMarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("MaterialMarkup"))
        Public ReadOnly Property MaterialMarkup As Decimal
            Get
                Return GetProperty(_MaterialMarkupProperty)
            End Get
        End Property
        Private Shared ReadOnly _PurchasesMarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("PurchasesMarkup"))
        Public ReadOnly Property PurchasesMarkup As Decimal
            Get
                Return GetProperty(_PurchasesMarkupProperty)
            End Get
        End Property
        Private Shared ReadOnly _SubContractMarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("SubContractMarkup"))
        Public ReadOnly Property SubContractMarkup As Decimal
            Get
                Return GetProperty(_SubContractMarkupProperty)
            End Get
        End Property
        Private Shared ReadOnly _EquipmentMarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("EquipmentMarkup"))
        Public ReadOnly Property EquipmentMarkup As Decimal
            Get
                Return GetProperty(_EquipmentMarkupProperty)
            End Get
        End Property
        ''' <summary>
        ''' This is registered under the name IsActive rather than Active, matching the reader
        ''' column loaded in Child_Fetch, and the rule added in AddBusinessRules is attached to this
        ''' PropertyInfo.
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("IsActive"))
        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()
            ' This attaches CanMakeRecordInactive to the active-flag property with priority 10,
            ' after the base class has registered its own rules.
            ValidationRules.AddRule(Of JobSourceDetail)(AddressOf CanMakeRecordInactive, _ActiveProperty, 10)
        End Sub

        Private Shared Function CanMakeRecordInactive(target As JobSourceDetail, e As Csla.Validation.RuleArgs) As Boolean

            ' Only the Job type and this row's Id are passed, not the current value of Active, so
            ' the answer depends only on the job itself.
            Dim result = InactiveDeleteRule.CanMakeRecordInactive(GetType(JobCosting.Job), target.Id)
            If Not result Then
                e.Description = "Cannot make record inactive."
                e.Severity = Csla.Validation.RuleSeverity.Error
                ' Besides reporting the broken rule, this deselects the row, so a job that may not
                ' be made inactive drops out of the update even though Include was loaded as True.
                target.Include = False
            End If
            ' False marks the rule broken with the Error severity set above, and True leaves the
            ' description and severity untouched.
            Return result
        End Function

        ''' <summary>
        ''' The constructor is private, so instances come only through GetObject and the data
        ''' portal, which can still call it.
        ''' </summary>
        Private Sub New()

        End Sub

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As JobSourceDetail
            ' FetchChild creates the object and runs Child_Fetch on the reader's current row;
            ' nothing here advances the reader, so the caller's Read loop decides which row is
            ' loaded.
            Return DataPortal.FetchChild(Of JobSourceDetail)(edr)
        End Function

#Region "   Data Access "

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                ' Id comes from the JobId column, and it is the value CanMakeRecordInactive passes
                ' on, so it must hold the job's key for the rule to check the right job.
                LoadProperty(_IdProperty, .GetInteger("JobId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' Every fetched job starts selected, and no column is read for this flag.
                LoadProperty(_IncludeProperty, True)
                LoadProperty(_GroupProperty, .GetInteger("JobGroupId"))
                LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
                LoadProperty(_PriorityProperty, .GetInteger("PriorityId"))
                LoadProperty(_StatusProperty, .GetInteger("StatusId"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_LabourMarkupProperty, .GetDecimal("LabourMarkUp"))
                LoadProperty(_MaterialMarkupProperty, .GetDecimal("MaterialMarkUp"))
                ' The column is PurchaseMarkUp (singular) while the property is PurchasesMarkup,
                ' so renaming either side breaks this mapping.
                LoadProperty(_PurchasesMarkupProperty, .GetDecimal("PurchaseMarkUp"))
                LoadProperty(_SubContractMarkupProperty, .GetDecimal("SubContractMarkUp"))
                LoadProperty(_EquipmentMarkupProperty, .GetDecimal("EquipmentMarkUp"))
                ' LoadProperty does not run business rules, so loading IsActive here does not by
                ' itself trigger CanMakeRecordInactive.
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
            End With
        End Sub


#End Region

    End Class

End Namespace
