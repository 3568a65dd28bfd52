' Models a sales lead as a Sale whose stage type is Lead, and guards how its status may change.
' CloseLead and ConvertLead move the status away from OpenLead or back to OriginalStatus. Both are
' gated by the CanWriteProperty override, which freezes the status once the lead was loaded in any
' other status. Rules registered in AddBusinessRules check status changes, keep LeadStage inside
' the chosen sales process, and reset LeadStage when SalesProcess changes. Save refuses a lead
' whose OpportunityStage is above zero.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace ContactManagement
''' -----------------------------------------------------------------------------
''' <summary>
''' This root aggregate represents sales lead record within the system
''' </summary>
''' -----------------------------------------------------------------------------
<Serializable()>
Public NotInheritable Class Lead
    Inherits Sale(Of Lead)

#Region "   Properties & Methods    "

    Public Overrides ReadOnly Property StageType As Core.Enumerations.StageType
        Get
            Return Core.Enumerations.StageType.Lead
        End Get
    End Property

    ''' <summary>
    ''' Passing False restores OriginalStatus rather than a fixed value, so it undoes a close made
    ''' since load. Because CanWriteProperty checks OriginalStatus, both branches succeed only on a
    ''' lead loaded as OpenLead.
    ''' </summary>
    Sub CloseLead(ByVal setClosed As Boolean)

        If setClosed Then

            If CanWriteProperty(_StatusProperty.Name) Then
                SetProperty(_StatusProperty, SaleStatus.ClosedLead)
            Else
                Throw New NotSupportedException("Unable to close lead")
            End If

        Else
            If CanWriteProperty(_StatusProperty.Name) Then
                SetProperty(_StatusProperty, OriginalStatus)
            Else
                Throw New NotSupportedException("Unable to un-close lead")
            End If
        End If

    End Sub

    Sub ConvertLead(ByVal setConverted As Boolean)

        If setConverted Then

            ' Conversion also needs the current LeadStage to match a processable stage, and the
            ' lookup here is not limited to this lead's SalesProcess, unlike ValidLeadStageSet. On
            ' failure the status is put back to OriginalStatus before throwing, so no in-memory
            ' status change survives a failed attempt.
            If CanWriteProperty(_StatusProperty.Name) AndAlso SalesProcessDetails.SalesStages.Any(Function(obj) obj.Id = LeadStage And obj.Processable) Then
                SetProperty(_StatusProperty, SaleStatus.OpenOpportunity)
                'Clone all extended properties from the lead object
                LoadProperty(_ExtendedProperties2Property, Core.ExtendedProperties.ExtendedPropertyList.GetList("Opportunity", Id))
            Else
                SetProperty(_StatusProperty, OriginalStatus)
                Throw New NotSupportedException("Unable to convert lead to an opportunity")
            End If

        Else
            If CanWriteProperty(_StatusProperty.Name) Then
                SetProperty(_StatusProperty, OriginalStatus)
            Else
                Throw New NotSupportedException("Unable to un-convert lead")
            End If
        End If

    End Sub

    ''' <summary>
    ''' True only when a processable stage whose Id is LeadStage exists within this lead's own
    ''' SalesProcess.
    ''' </summary>
    Function ValidLeadStageSet() As Boolean
        Return SalesProcessDetails.SalesStages.Any(Function(obj) obj.Id = LeadStage And obj.Processable And obj.SalesProcess = Me.SalesProcess)
    End Function

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

        ' Status stays writable only for a lead loaded as OpenLead; for example, a lead fetched as
        ' ClosedLead cannot be reopened or converted. LeadStage needs a SalesProcess above zero to
        ' choose from.
        If propertyName.Equals(_StatusProperty.Name) AndAlso OriginalStatus <> SaleStatus.OpenLead Then
            Return False
        ElseIf propertyName.Equals(_LeadStageProperty.Name) Then
            Return SalesProcess > 0
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If

    End Function

#End Region

#Region "   Business Rules  "

    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()

        ValidationRules.AddRule(AddressOf ValidateLeadStatus, _StatusProperty)
        ValidationRules.AddRule(AddressOf ValidLeadStage, _LeadStageProperty, 1)
        ValidationRules.AddRule(AddressOf SetLeadStage, _SalesProcessProperty, 1)

    End Sub

    Private Shared Function ValidateLeadStatus(target As Lead, e As Csla.Validation.RuleArgs) As Boolean

        ' Each rule here acts only when RuleState is PropertyHasChanged; any other state reports
        ' the rule as valid.
        If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

        'Don't allow status back to OpenLead
        If e.PropertyName.Equals(_StatusProperty.Name) AndAlso target.OriginalStatus = SaleStatus.OpenLead Then
            If (target.ClosedOn.HasValue Or target.ConvertedOn.HasValue) Then
                e.Description = "Cannot change the status of a lead that is already converted or closed"
                Return False
            End If
        End If

        Return True

    End Function

    Private Shared Function ValidLeadStage(target As Lead, e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

        ' Two checks run in order: the stage must belong to the current SalesProcess, and it must
        ' not be an Opportunity-type stage. For example, stage 7 of process 2 fails the first
        ' check while the lead is in process 3.
        If Not target.SalesProcessDetails.SalesStages.Any(Function(obj) obj.SalesProcess = target.SalesProcess AndAlso obj.Id = target.LeadStage) Then
            e.Description = "Invalid stage selection for sales process"
            Return False
        ElseIf target.SalesProcessDetails.SalesStages.Any(Function(obj) obj.SalesProcess = target.SalesProcess AndAlso obj.Id = target.LeadStage AndAlso obj.StageType = StageType.Opportunity) Then
            e.Description = "Invalid stage type for sales process"
            Return False
        Else
            Return True
        End If

    End Function

    Private Shared Function SetLeadStage(target As Lead, e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

        ' A sales process change resets the lead to that process's lead stage with the lowest
        ' SortOrder, if it has one.
        Dim firstStage = target.SalesProcessDetails.SalesStages.OrderBy(Function(o) o.SortOrder).Where(Function(obj) obj.SalesProcess = target.SalesProcess _
                                                                                                    AndAlso obj.StageType = StageType.Lead).FirstOrDefault
        ' If the new process has no Lead-type stage, LeadStage keeps its previous value and the
        ' rule still reports valid.
        If firstStage IsNot Nothing Then target.LeadStage = firstStage.Id

        Return True

    End Function
#End Region

    Public Overrides Function Save() As Lead

        ' A positive OpportunityStage marks a lead that has already been converted, so saving it
        ' again as a lead is refused before the base Save runs.
        If OpportunityStage > 0 Then
            Throw New NotSupportedException("Cannot re-save a lead that has been converted to an opportunity.")
        End If
        Return MyBase.Save()
    End Function

End Class
End Namespace
