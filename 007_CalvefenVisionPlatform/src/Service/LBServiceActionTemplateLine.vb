Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Transaction

Namespace Service

    ''' <summary>
    ''' Labour (LB) line on a service action template. Choosing a staff account fills the
    ''' description and labour rate, and a labour rate or type change recalculates cost and charge.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class LBServiceActionTemplateLine
        Inherits ServiceActionTemplateLine
        Implements IStaffDetail

#Region " Properties "

        ''' <summary>
        ''' Holds additional information pertaining to code
        ''' </summary>
        Public ReadOnly Property StaffDetails As StaffDetailInfo Implements IStaffDetail.StaffDetails
            Get
                ' Looked up through the detail cache by Account on every access. Nothing is stored
                ' on the line itself.
                Return DetailInfoCache.GetCache().GetObject(Of StaffDetailInfo)(Me.Account)
            End Get
        End Property

#End Region

#Region " Overrides "

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            Select Case propertyName

                ' Labour rate and type are always editable on labour lines, whatever the base
                ' class allows.
                Case ServiceActionTemplateLine._LabourRateProperty.Name _
                    , ServiceActionTemplateLine._LabourTypeProperty.Name
                    Return True

                ' Cost and charge fields are never user-editable here. LabourRateOrTypeChanged
                ' loads cost, unit cost, unit charge and charge directly.
                Case ServiceActionTemplateLine._CostProperty.Name _
                    , ServiceActionTemplateLine._UnitCostProperty.Name
                    Return False

                Case ServiceActionTemplateLine._ChargeProperty.Name _
                    , ServiceActionTemplateLine._UnitChargeProperty.Name
                    Return False

            End Select

            ' Every other property falls back to the base rules.
            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Validation "

        ''' <summary>
        ''' Add any field validation rules
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of LBServiceActionTemplateLine) _
                (AddressOf Validation.CommonRules.ValidServiceStaff, ServiceActionTemplateLine._AccountProperty)

            ValidationRules.AddRule(Of LBServiceActionTemplateLine) _
                (AddressOf Validation.CommonRules.ValidLabourType, ServiceActionTemplateLine._LabourTypeProperty)

            ValidationRules.AddRule(Of LBServiceActionTemplateLine) _
                (AddressOf Validation.CommonRules.ValidServiceLabourRate, ServiceActionTemplateLine._LabourRateProperty)

            ' Registered on Account, so a staff change fills in the description and labour rate.
            ValidationRules.AddRule(Of LBServiceActionTemplateLine)(AddressOf UpdateStaffRelatedProperties, ServiceActionTemplateLine._AccountProperty)

            ValidationRules.AddRule(Of LBServiceActionTemplateLine)(AddressOf ValueRequired, ServiceActionTemplateLine._LabourTypeProperty)
            ValidationRules.AddRule(Of LBServiceActionTemplateLine)(AddressOf ValueRequired, ServiceActionTemplateLine._LabourRateProperty)

            ' A labour type change also rechecks the labour rate rules.
            ValidationRules.AddDependentProperty(ServiceActionTemplateLine._LabourTypeProperty, ServiceActionTemplateLine._LabourRateProperty)

            ' Registered on both type and rate so that either change recalculates cost and charge.
            ValidationRules.AddRule(Of LBServiceActionTemplateLine)(AddressOf LabourRateOrTypeChanged, ServiceActionTemplateLine._LabourTypeProperty)
            ValidationRules.AddRule(Of LBServiceActionTemplateLine)(AddressOf LabourRateOrTypeChanged, ServiceActionTemplateLine._LabourRateProperty)

        End Sub

        ''' <summary>
        ''' Update staff related properties
        ''' </summary>
        Private Shared Function UpdateStaffRelatedProperties(ByVal target As LBServiceActionTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Only acts when RuleState is None. It always returns True, so this rule never marks
            ' the account invalid.
            If target.RuleState <> Validation.ValidationRuleState.None Then Return True

            ' Overwrites any existing description, for example "Ann" and "Lee" give "Ann Lee". A
            ' missing first or last name leaves a stray space.
            target.Description = String.Format("{0} {1}", target.StaffDetails.FirstName, target.StaffDetails.LastName)
            ' Takes the Id of the staff member's default labour rate.
            target.LabourRate = target.StaffDetails.LabourRate.Id

            ' Rechecks the labour rate rules, including LabourRateOrTypeChanged, so cost and
            ' charge follow the new rate.
            target.PropertyHasChanged(_LabourRateProperty.Name)

            Return True

        End Function

        ''' <summary>
        ''' Labour Rate or type has changed
        ''' </summary>
        Private Shared Function LabourRateOrTypeChanged(ByVal target As LBServiceActionTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' With no root parent, or when RuleState is not None, nothing is recalculated and the
            ' rule still passes.
            If (target.RuleState <> Validation.ValidationRuleState.None) OrElse (target.RootParent Is Nothing) Then Return True

            If target.LineType = ServiceLineType.LB Then

                Dim labourTypeCoefficient As Decimal = 1
                labourTypeCoefficient = target.LabourTypeDetails.Coefficient

                'update unit cost if it is not changed by user but should recalculated after Labour Rate/Type has been changed
                If Not e.PropertyName.Equals(_UnitCostProperty.Name) AndAlso Not e.PropertyName.Equals(_CostProperty.Name) Then
                    ' For example, cost rate 20.00 with coefficient 1.5 gives unit cost 30.00.
                    ' Quantity 4 then gives cost 120.00. Neither value is rounded.
                    target.LoadProperty(_UnitCostProperty, target.LabourRateDetails.CostRate * labourTypeCoefficient)
                    ' LoadProperty sets values without running rules, so these assignments do not
                    ' trigger this rule again.
                    target.LoadProperty(_CostProperty, target.UnitCost * target.Quantity)
                End If

                ' Unit charge follows the charge rate and coefficient in the same way as unit cost.
                target.LoadProperty(_UnitChargeProperty, target.LabourRateDetails.ChargeRate * labourTypeCoefficient)

                ' Rounded to the base currency's decimals, away from zero. For example, 12.345 × 1
                ' at 2 decimals gives 12.35.
                target.LoadProperty(_ChargeProperty, Decimal.Round(target.UnitCharge * target.Quantity, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

            End If

            Return True

        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Instances come only from the shared factory methods through the data portal.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region " Child Data Access "

        ''' <summary>
        ''' Creates a new Service Action Template line object
        ''' </summary>
        ''' <returns>A reference to the newly created Service Action Template line object</returns>
        Protected Friend Shared Function NewObject() As LBServiceActionTemplateLine

            Return DataPortal.CreateChild(Of LBServiceActionTemplateLine)()

        End Function

        ''' <summary>
        ''' Creates a Service Action Template line object from the given reader
        ''' </summary>
        ''' <param name="edr">A datareader pointing at a Service Action Template line record</param>
        ''' <returns>A reference to the populated Service Action Template line object</returns>
        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As LBServiceActionTemplateLine

            Return DataPortal.FetchChild(Of LBServiceActionTemplateLine)(edr)

        End Function

        ''' <summary>
        ''' Create a Service Action Template level object from the given source object
        ''' </summary>
        ''' <param name="source">The Service Action Template line object that is to be copied</param>
        ''' <returns>A new Service Action line object with properties copied from the given source object</returns>
        Protected Friend Shared Function GetObject(ByVal source As ServiceActionTemplateLine) As LBServiceActionTemplateLine

            ' A null source yields a blank labour line with the usual defaults.
            If source Is Nothing Then
                Return DataPortal.CreateChild(Of LBServiceActionTemplateLine)()
            End If

            Return DataPortal.CreateChild(Of LBServiceActionTemplateLine)(source)

        End Function

        ''' <summary>
        ''' Called when a new object is created - used to initialize values
        ''' </summary>
        Protected Overloads Sub Child_Create()

            ' LoadProperty is used so that no rules run while defaults are set.
            LoadProperty(_LineTypeProperty, ServiceLineType.LB)

            'Default labour type to active one
            LoadProperty(_LabourTypeProperty, (From o In LabourTypeLookupInfoList.GetList() Where o.Active).FirstOrDefault?.Id)

            MyBase.Child_Create()

        End Sub

        Protected Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            OnFetch(edr)

        End Sub

        Protected Overloads Sub Child_Create(ByVal source As ServiceActionTemplateLine)

            ' Labour defaults are applied before the base copy from the source runs.
            Child_Create()

            MyBase.Child_Create(source)

        End Sub

        ''' <summary>
        ''' Inserts a new Service Action Template line
        ''' </summary>
        Public Overloads Sub Child_Insert(ByVal parent As ServiceActionTemplate)

            ' Insert and update share one persistence routine.
            OnInsertUpdate(parent)

        End Sub

        ''' <summary>
        ''' Updates an existing Service Action Template line
        ''' </summary>
        Public Overloads Sub Child_Update(ByVal parent As ServiceActionTemplate)

            OnInsertUpdate(parent)

        End Sub

        ''' <summary>
        ''' Self deletes a Service Action Template line
        ''' </summary>
        Public Overloads Sub Child_DeleteSelf(ByVal parent As ServiceActionTemplate)

            OnDeleteSelf(parent)

        End Sub

#End Region

    End Class

End Namespace
