Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting.Transaction

    ''' <summary>
    ''' Job cost line for staff time. Account holds the staff Id. Choosing a staff member fills in
    ''' the description, cost rate, charge rate and labour rate, and the labour rate decides whether
    ''' cost and charge can be edited.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class LBJobCostLine
        Inherits JobCostLine
        Implements IStaffDetail

#Region "Fields And Properties"

        Public ReadOnly Property StaffDetails As StaffDetailInfo Implements IStaffDetail.StaffDetails
            Get
                ' Looks up the staff record in the shared detail cache by the Account value.
                Return DetailInfoCache.GetCache().GetObject(Of StaffDetailInfo)(Account)
            End Get
        End Property

        Public Overrides ReadOnly Property AllowedBaseCostCategories As IEnumerable(Of BaseCostCategory)
            Get
                ' Limits this line to the Labour base cost category.
                Return New List(Of BaseCostCategory) From {BaseCostCategory.Labour}
            End Get
        End Property

#End Region

#Region " Override Methods "

        Protected Friend Overrides Sub AddJobLedgerPostings(ByVal Postings As System.Collections.Generic.List(Of Core.Transaction.IPostJCTransactionLine))

            MyBase.AddJobLedgerPostings(Postings)

            ' Adds one staff cost entry to the job ledger with quantity, base cost, a zero amount
            ' and the charge, using the root transaction's number, reference, date and Id.
            Postings.Add(JCPosting.NewStaffCost(RootParent.Job, Account, Id, Quantity, BaseCost, 0, Charge,
                                           Description, RootParent.TransactionNumber, RootParent.Reference, RootParent.TransactionDate,
                                           TransactionType.JobCost,
                                           CostCentre, Stage, CostCategory, LabourType, LabourRate, RootParent.TransactionId, TransactionType.JobCost))


        End Sub

#End Region

#Region "Business Rules"

        ''' <summary>
        ''' Select Case True takes the first case whose test matches. Transaction number, reference,
        ''' labour rate and labour type are always writable. Cost fields can be edited only for a
        ''' valid staff member whose labour rate allows variable cost, and the charge and markup
        ''' fields only when it allows variable charge. Any other property falls back to the base
        ''' rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            Select Case True

                Case propertyName.Equals(_TransactionNumberProperty.Name), propertyName.Equals(_ReferenceProperty.Name)
                    Return True

                Case propertyName.Equals(_LabourRateProperty.Name), propertyName.Equals(_LabourTypeProperty.Name)
                    Return True

                Case propertyName.Equals(_CostProperty.Name),
                     propertyName.Equals(_UnitCostProperty.Name)
                    Return StaffDetails.IsValid AndAlso LabourRateDetails.CostVariable

                Case propertyName.Equals(_ChargeProperty.Name),
                     propertyName.Equals(_UnitChargeProperty.Name),
                     propertyName.Equals(_MarkupProperty.Name)
                    Return StaffDetails.IsValid AndAlso LabourRateDetails.ChargeVariable
                Case Else
                    Return MyBase.CanWriteProperty(propertyName)
            End Select

        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf JobLine(Of JobCostLine).ValueRequired, _AccountProperty, 0)
            ValidationRules.AddRule(AddressOf ValidateAccount, _AccountProperty, 0)
            ' Priority 1 runs this after the priority 0 required and validity checks on Account.
            ValidationRules.AddRule(AddressOf UpdateStaffRelatedProperties, _AccountProperty, 1) 'set the price

            ValidationRules.AddRule(AddressOf JobLine(Of JobCostLine).ValueRequired, _LabourRateProperty)
            ValidationRules.AddRule(AddressOf JobLine(Of JobCostLine).ValueRequired, _LabourTypeProperty)
            'Refresh everything when Labour Rate , Type or Category changes

            ValidationRules.AddRule(AddressOf JobLine(Of JobCostLine).LabourRateOrTypeChanged, _LabourTypeProperty, 3)
            ' Priority 3 runs the refresh after the staff defaults, including when the labour rate
            ' is set by UpdateStaffRelatedProperties.
            ValidationRules.AddRule(AddressOf JobLine(Of JobCostLine).LabourRateOrTypeChanged, _LabourRateProperty, 3)
            ValidationRules.AddRule(AddressOf JobLine(Of JobCostLine).LabourRateOrTypeChanged, _CostCategoryProperty, 3)
        End Sub

        ''' <summary>
        ''' Acts only on a user change to Account, not on fetch or other rule runs. Unit cost and
        ''' unit charge are loaded directly and then announced with PropertyHasChanged so that their
        ''' dependent rules run. LabourRate is set through its property last, which triggers the
        ''' labour rate refresh.
        ''' </summary>
        Public Shared Function UpdateStaffRelatedProperties(ByVal target As LBJobCostLine,
                                                            ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

            If target.FieldManager.IsFieldDirty(_AccountProperty) Then
                target.Description = String.Format("{0} {1}", target.StaffDetails.FirstName, target.StaffDetails.LastName)
                target.LoadProperty(_UnitCostProperty, target.StaffDetails.LabourRate.CostRate)
                target.PropertyHasChanged(_UnitCostProperty.Name)
                target.LoadProperty(_UnitChargeProperty, target.StaffDetails.LabourRate.ChargeRate)
                target.PropertyHasChanged(_UnitChargeProperty.Name)
                target.LabourRate = target.StaffDetails.LabourRate.Id
            End If

            Return True
        End Function

        ''' <summary>
        ''' Fails when the staff Id matches no record, or when the staff member is not active for
        ''' jobs.
        ''' </summary>
        Private Shared Function ValidateAccount(ByVal target As LBJobCostLine,
                                                ByVal e As Csla.Validation.RuleArgs) As Boolean
            If Not target.StaffDetails.IsValid Then
                e.Description = "This staff does not exist"
                Return False
            End If

            If Not target.StaffDetails.JobActive Then
                e.Description = "This staff is inactive"
                Return False
            End If

            Return True
        End Function

#End Region

#Region " Constructors "

        Protected Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region "Child Methods"

        ''' <summary>
        ''' Marks the line as labour and defaults the labour type to the first active type in the
        ''' lookup list, when there is one, before the base defaults are applied.
        ''' </summary>
        Private Sub Child_Create()
            LoadProperty(_AccountTypeProperty, JobLineType.LB)

            Dim defaultLabourType = From o In LabourTypeLookupInfoList.GetList()
                                    Where o.Active
            If defaultLabourType IsNot Nothing AndAlso defaultLabourType.Count > 0 Then
                LoadProperty(_LabourTypeProperty, defaultLabourType.FirstOrDefault.Id)
            End If

            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Applies the blank-line defaults first, then copies values from the source line so that
        ''' they replace the defaults.
        ''' </summary>
        Private Sub Child_Create(ByVal source As IJobTransactionLine)
            Child_Create()
            MyBase.Child_Create(source)
        End Sub

        Protected Friend Shared Function NewObject() As LBJobCostLine
            Return DataPortal.CreateChild(Of LBJobCostLine)()
        End Function

        Protected Friend Shared Function GetObject(ByVal source As IJobTransactionLine) As LBJobCostLine
            ' A null source produces a blank new line instead of a copy.
            If source Is Nothing Then Return NewObject()
            Return DataPortal.CreateChild(Of LBJobCostLine)(source)
        End Function

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As LBJobCostLine
            ' Passes the labour type so that OnFetch reads the staff, labour rate and labour type
            ' columns.
            Return DataPortal.FetchChild(Of LBJobCostLine)(edr, JobLineType.LB)
        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As JobLineType)
            OnFetch(edr, AccountType)
        End Sub

        ''' <summary>
        ''' Insert and update share one routine, because the merge procedure handles both cases.
        ''' </summary>
        Private Sub Child_Insert(ByVal parent As JobCost, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_Update(ByVal parent As JobCost, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        ''' <summary>
        ''' The IsPosted flag is not used when deleting.
        ''' </summary>
        Private Sub Child_DeleteSelf(ByVal parent As JobCost, ByVal IsPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

#End Region


    End Class

End Namespace
