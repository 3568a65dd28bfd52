' A sales template line whose Account holds a job id. The job details are loaded lazily and kept
' in a registered field. When the job changes, a rule fills in the description, notes and tax
' code. Validation rejects missing, inactive or advanced jobs, and jobs belonging to a different
' customer than the template's. Location, unit of measure and project cannot be written, and the
' project always follows the job. Creation and persistence go through the CSLA child data portal
' with line type JC.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common

Namespace Debtors

  <Serializable()> _
  Public NotInheritable Class JCSalesTemplateLine

    Inherits SalesTemplateLine

#Region " Property Info "

    Private Shared ReadOnly _JobDetailsProperty As PropertyInfo(Of JobCosting.JobDetailInfo) = _
    RegisterProperty(Of JobCosting.JobDetailInfo)(GetType(JCSalesTemplateLine), New PropertyInfo(Of JobCosting.JobDetailInfo)("JobDetails"))

#End Region

#Region " Properties "

    Public ReadOnly Property JobDetails() As JobCosting.JobDetailInfo
      Get
        ' Loaded on first read only. After that it stays in the field until ValidateJob reloads it
        ' when Account changes.
        If FieldManager.FieldExists(_JobDetailsProperty) = False Then LoadProperty(_JobDetailsProperty, JobCosting.JobDetailInfo.GetObject(Me.Account))
        Return GetProperty(_JobDetailsProperty)
      End Get
    End Property

    ''' <summary>
    ''' Reading always returns the job's project.
    ''' </summary>
    Public Overrides Property Project() As Integer
      Get
        Return Me.JobDetails.ProjectId
      End Get
      Set(value As Integer)
        ' The given value is ignored; the field is reloaded with the job's project, so the project
        ' can only come from the job.
        LoadProperty(_ProjectProperty, Me.JobDetails.ProjectId)
      End Set
    End Property

#End Region

#Region " Authorization Rules "

    ''' <summary>
    ''' Location and unit of measure are made read-only, along with project, which is derived from
    ''' the job.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

      If propertyName.Equals(_LocationProperty.Name) _
      OrElse propertyName.Equals(_UnitOfMeasureProperty.Name) _
      OrElse propertyName.Equals(_ProjectProperty.Name) Then
        Return False
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region "Validation"

    ''' <summary>
    ''' ValidateJob uses the default priority 0 and so runs before the priority-1 update rule. This
    ''' reloads the job details for the new account before description, notes and tax code are
    ''' copied from them.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      With ValidationRules
        'Job related rules
        .AddRule(Of JCSalesTemplateLine)(AddressOf UpdateJCRelatedProperties, _AccountProperty, 1)
        .AddRule(Of JCSalesTemplateLine)(AddressOf ValidateJob, _AccountProperty)
      End With
    End Sub

    Private Shared Function UpdateJCRelatedProperties(ByVal target As JCSalesTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

      With target

        'If in a deleted state then leave this rule.
        If .RuleState <> Validation.ValidationRuleState.None OrElse .RootParent Is Nothing Then Return True

        ' Only a changed job repopulates the line, so the user's edits to description, notes or
        ' tax code survive other rule runs.
        If .FieldManager.IsFieldDirty(_AccountProperty) Then
          'Load up the template line with the job details
          .Description() = .JobDetails.Description
          .Notes() = .JobDetails.Remarks

          ' For taxable customers the tax code comes from the customer's own code, then the job's
          ' tax code, then the system taxable default. Non-taxable and export customers get the
          ' system default for their status.
          Select Case .CustomerDetails.TaxStatus
            Case CustomerTaxStatus.Taxable
              If .CustomerDetails.TaxCode.Id <> 0 Then
                'User override tax code.
                .TaxCode = .CustomerDetails.TaxCode.Id
              Else
                If .JobDetails.TaxCodeDetails.Id = 0 Then
                  'System Default tax code
                  .TaxCode = CType(.Parent, SalesTemplateLineList).RootParent.Defaults.DR.TaxableTaxCode
                Else
                  'Job override tax code.
                  .TaxCode = .JobDetails.TaxCodeDetails.Id
                End If
              End If

            Case CustomerTaxStatus.NonTaxable
              'System Default tax code
              .TaxCode = CType(.Parent, SalesTemplateLineList).RootParent.Defaults.DR.NonTaxableTaxCode

            Case CustomerTaxStatus.Export
              'System Default tax code
              .TaxCode = CType(.Parent, SalesTemplateLineList).RootParent.Defaults.DR.ExportTaxCode

          End Select
        End If

      End With

      Return True
    End Function

    ''' <summary>
    ''' Checks in order that the job exists, is active, is not an advanced job, and belongs to the
    ''' template's customer. The first failure sets the message and stops.
    ''' </summary>
    Private Shared Function ValidateJob(ByVal target As JCSalesTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      'Get hold of the Job that this line relates to.
      target.LoadProperty(_JobDetailsProperty, JobCosting.JobDetailInfo.GetObject(target.Account))

      If target.JobDetails.IsValid = False Then
        e.Description = "This Job does not exist"
        Return False
      End If

      If target.JobDetails.Active = False Then
        e.Description = "This Job is inactive"
        Return False
      End If

      If target.JobDetails.AdvancedJob Then
        e.Description = "An advanced job cannot be used on a sales template"
        Return False
      End If

      ' Check the customer on the job is the actually the customer on the template.
      If target.RootParent.Customer <> target.JobDetails.CustomerDetails.Id Then
        e.Description = "This is the incorrect customer for this job"
        Return False
      End If

      Return True
    End Function

#End Region

#Region "Constructors"

    Protected Sub New()
      ' Prevent direct creation
    End Sub

#End Region

#Region "Creation/Fetching"

    Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As JCSalesTemplateLine
      ' The JC line type is passed so the shared base fetch knows which kind of line it is
      ' loading.
      Return DataPortal.FetchChild(Of JCSalesTemplateLine)(New Object() {edr, SalesLineType.JC, currencyDetails})
    End Function

    Protected Friend Shared Function NewObject() As JCSalesTemplateLine
      Return DataPortal.CreateChild(Of JCSalesTemplateLine)()
    End Function

    Protected Friend Shared Function NewObject(ByVal source As SalesTemplateLine) As JCSalesTemplateLine
      Return DataPortal.CreateChild(Of JCSalesTemplateLine)(New Object() {source})
    End Function

    Private Sub Child_Create()
      MyBase.LoadProperty(_AccountTypeProperty, SalesLineType.JC)
      MyBase.Child_Create()
    End Sub

    Private Sub Child_Create(source As SalesTemplateLine)
      ' The line type is set before base creation so the base sees a JC line.
      MyBase.LoadProperty(_AccountTypeProperty, SalesLineType.JC)
      ' Only the quantity is copied here; unlike the IC line, no account, location or tax fields
      ' are copied from the source.
      MyBase.LoadProperty(_QuantityProperty, source.Quantity)
      MyBase.Child_Create(source)
    End Sub

    Private Sub Child_Fetch(edr As ExtendedSafeDataReader, AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)
      MyBase.OnFetch(edr, AccountType, currencyDetails)
    End Sub

    Private Sub Child_Insert(ByVal parent As SalesTemplate)
      ' Insert and update share one base routine, passing the parent template that owns the line.
      MyBase.OnInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(ByVal parent As SalesTemplate)
      MyBase.OnInsertUpdate(parent)
    End Sub

    Private Sub Child_DeleteSelf(ByVal parent As SalesTemplate)
      MyBase.OnDeleteSelf(parent)
    End Sub

#End Region

  End Class

End Namespace
