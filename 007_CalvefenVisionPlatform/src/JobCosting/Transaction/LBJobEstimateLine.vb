' A job estimate line for staff labour. Account names the staff member, whose details come from
' DetailInfoCache, and the line allows only the Labour cost category. Rules require an existing,
' job-active staff member, a labour rate and a labour type. Changing the staff member fills the
' description, unit cost, unit charge and labour rate from that staff member's rate. Whether cost
' and charge are editable follows the labour rate's variable flags. New lines default to the first
' active labour type and quantity 1, and persistence is passed to the base class.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Maintenance
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Interfaces

Namespace JobCosting.Transaction
  <Serializable()> _
  Public NotInheritable Class LBJobEstimateLine
    Inherits JobEstimateLine
    Implements IStaffDetail

#Region " Properties "

    Public ReadOnly Property StaffDetails As StaffDetailInfo Implements IStaffDetail.StaffDetails
      Get
        Return DetailInfoCache.GetCache.GetObject(Of StaffDetailInfo)(Account)
      End Get
    End Property

    Public Overrides ReadOnly Property AllowedBaseCostCategories As IEnumerable(Of Enumerations.BaseCostCategory)
      Get
        ' The only allowed category is Labour, whatever the account.
        Return New List(Of Enumerations.BaseCostCategory) From {Enumerations.BaseCostCategory.Labour}
      End Get
    End Property

#End Region

#Region "Constructors and Factory Methods"

    Protected Sub New()
      MyBase.New()
    End Sub

    Protected Friend Shared Function NewObject() As LBJobEstimateLine
      Return DataPortal.CreateChild(Of LBJobEstimateLine)()
    End Function

    Protected Friend Shared Function GetObject(source As IJobTransactionLine) As LBJobEstimateLine
      If source Is Nothing Then
        Return NewObject()
      End If
      Return DataPortal.CreateChild(Of LBJobEstimateLine)(source)
    End Function

    Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As LBJobEstimateLine
      Return DataPortal.FetchChild(Of LBJobEstimateLine)(edr, JobLineType.LB)
    End Function

#End Region

#Region "Transaction Rules"

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If Not CanModifyLines() Then Return False

      If propertyName.Equals(_CostProperty.Name) OrElse propertyName.Equals(_UnitCostProperty.Name) Then
        ' Cost and unit cost are editable only for an existing staff member whose labour rate
        ' allows a variable cost. Charge, unit charge and markup follow the rate's variable-charge
        ' flag in the same way.
        Return StaffDetails.IsValid AndAlso LabourRateDetails.CostVariable
      ElseIf propertyName.Equals(_ChargeProperty.Name) OrElse propertyName.Equals(_UnitChargeProperty.Name) OrElse propertyName.Equals(_MarkupProperty.Name) Then
        Return StaffDetails.IsValid AndAlso LabourRateDetails.ChargeVariable
      ElseIf propertyName.Equals(_LabourRateProperty.Name) OrElse propertyName.Equals(_LabourTypeProperty.Name) Then
        Return True
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      'Account
      ValidationRules.AddRule(Of LBJobEstimateLine)(AddressOf JobLine(Of JobEstimateLine).ValueRequired, _AccountProperty, 0)
      ' ValueRequired and ValidateAccount run at priority 0, before UpdateStaffRelatedProperties
      ' at priority 1.
      ValidationRules.AddRule(Of LBJobEstimateLine)(AddressOf ValidateAccount, _AccountProperty, 0)
      ValidationRules.AddRule(Of LBJobEstimateLine)(AddressOf UpdateStaffRelatedProperties, _AccountProperty, 1)

      'Labor Rate and Labour Type required
      ValidationRules.AddRule(Of LBJobEstimateLine)(AddressOf JobLine(Of JobEstimateLine).ValueRequired, _LabourRateProperty)
      ValidationRules.AddRule(Of LBJobEstimateLine)(AddressOf JobLine(Of JobEstimateLine).ValueRequired, _LabourTypeProperty)

      'Labour Type and Labor Rate changed
      ValidationRules.AddRule(Of LBJobEstimateLine)(AddressOf JobLine(Of JobEstimateLine).LabourRateOrTypeChanged, _LabourTypeProperty, 3)
      ' Changing the labour type, the labour rate or the cost category runs the same
      ' LabourRateOrTypeChanged rule.
      ValidationRules.AddRule(Of LBJobEstimateLine)(AddressOf JobLine(Of JobEstimateLine).LabourRateOrTypeChanged, _LabourRateProperty, 3)

      'Cost category changed
      ValidationRules.AddRule(Of LBJobEstimateLine)(AddressOf JobLine(Of JobEstimateLine).LabourRateOrTypeChanged, _CostCategoryProperty, 3)

    End Sub

    Public Shared Function UpdateStaffRelatedProperties(target As LBJobEstimateLine, e As Csla.Validation.RuleArgs) As Boolean
      If target.RuleState <> Validation.ValidationRuleState.Normal Then Return True

      ' Defaults are applied only when the staff field itself is dirty and the rule state is
      ' Normal.
      If target.FieldManager.IsFieldDirty(_AccountProperty) Then
        target.Description = String.Format("{0} {1}", target.StaffDetails.FirstName, target.StaffDetails.LastName)
        ' The rate is loaded directly, then PropertyHasChanged reports the change so rules and
        ' listeners see the new value.
        target.LoadProperty(_UnitCostProperty, target.StaffDetails.LabourRate.CostRate)
        target.PropertyHasChanged(_UnitCostProperty.Name)

        target.LoadProperty(_UnitChargeProperty, target.StaffDetails.LabourRate.ChargeRate)
        target.PropertyHasChanged(_UnitChargeProperty.Name)

        ' LabourRate is set through its property, after both rates are loaded.
        target.LabourRate = target.StaffDetails.LabourRate.Id
      End If

      Return True
    End Function

    Private Shared Function ValidateAccount(target As LBJobEstimateLine, e As Csla.Validation.RuleArgs) As Boolean

      ' A missing staff member is reported before an inactive one.
      If Not target.StaffDetails.IsValid Then
        e.Description = "This staff does not exist"
        Return False
      ElseIf Not target.StaffDetails.JobActive Then
        e.Description = "This staff is inactive"
        Return False
      End If
      Return True
    End Function

#End Region

#Region "Data Access"

#Region "Create"

    Private Sub Child_Create()
      MyBase.Child_Create()
      ' The LB type is loaded after the base class's create.
      LoadProperty(_AccountTypeProperty, JobLineType.LB)

      Dim labourTypes = Calvefen.Vision.Platform.Core.CalvefenReadOnlyListBase(Of LabourTypeLookupInfoList, LabourTypeLookupInfo).GetList.Where(Function(o) o.Active)
      ' The first active labour type becomes the default. If none is active, the type stays as the
      ' base class set it.
      If labourTypes IsNot Nothing AndAlso labourTypes.Count > 0 Then
        LoadProperty(_LabourTypeProperty, labourTypes.FirstOrDefault.Id)
      End If
      ' The quantity defaults to 1.
      LoadProperty(_QuantityProperty, 1D)
    End Sub

    Private Sub Child_Create(source As IJobTransactionLine)
      Child_Create()
      ' Type and defaults are set first, then the base class applies the source line.
      MyBase.Child_Create(source)
    End Sub
#End Region

#Region "Fetch"

    Private Sub Child_Fetch(edr As ExtendedSafeDataReader, AccountType As JobLineType)
      ' AccountType is the LB value passed in by GetObject.
      OnFetch(edr, AccountType)
    End Sub

#End Region

#Region "Insert"

    Private Sub Child_Insert(parent As JobEstimate)
      OnInsertUpdate(parent)
    End Sub

#End Region

#Region "Update"

    Private Sub Child_Update(parent As JobEstimate)
      OnInsertUpdate(parent)
    End Sub

#End Region

#Region "Delete"

    Private Sub Child_DeleteSelf(parent As JobEstimate)
      OnDeleteSelf(parent)
    End Sub

#End Region

#End Region

  End Class
End Namespace
