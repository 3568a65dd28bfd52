' Models a sales opportunity as a Sale whose stage type is Opportunity, and controls how it is won
' or lost. OpportunityWon and OpportunityLost set a closing status or restore OriginalStatus. Both
' are gated by a CanWriteProperty override that locks the status once a saved record has left
' OpenOpportunity or carries a won or lost date. Rules added in AddBusinessRules check status
' changes, keep OpportunityStage within the sales process while copying its Probability, and move
' to the first opportunity stage when SalesProcess changes.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace ContactManagement
''' -----------------------------------------------------------------------------
''' <summary>
''' This root aggregate represents sales opportunity record within the system
''' </summary>
''' -----------------------------------------------------------------------------
<Serializable()>
Public NotInheritable Class Opportunity
    Inherits Sale(Of Opportunity)


#Region "   Properties & Methods    "

    Public Overrides ReadOnly Property StageType As Core.Enumerations.StageType
        Get
            Return Core.Enumerations.StageType.Opportunity
        End Get
    End Property

    Sub OpportunityWon(ByVal setWon As Boolean)

        If setWon Then

            ' Winning needs the current OpportunityStage to match a processable stage, searched
            ' across all loaded stages rather than only this SalesProcess. On failure the status
            ' is put back to OriginalStatus before throwing.
            If CanWriteProperty(_StatusProperty.Name) AndAlso SalesProcessDetails.SalesStages.Any(Function(obj) obj.Id = OpportunityStage And obj.Processable) Then
                SetProperty(_StatusProperty, SaleStatus.WonOpportunity)
            Else
                SetProperty(_StatusProperty, OriginalStatus)
                Throw New NotSupportedException("Unable to mark opportunity as won")
            End If

        Else
            If CanWriteProperty(_StatusProperty.Name) Then
                SetProperty(_StatusProperty, OriginalStatus)
            Else
                Throw New NotSupportedException("Unable to un-mark opportunity as won")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Unlike OpportunityWon, losing needs no processable stage, only a writable status; passing
    ''' False restores OriginalStatus.
    ''' </summary>
    Sub OpportunityLost(ByVal setLost As Boolean)

        If setLost Then

            If CanWriteProperty(_StatusProperty.Name) Then
                SetProperty(_StatusProperty, SaleStatus.LostOpportunity)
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

    ''' <summary>
    ''' True only for a processable stage whose Id is OpportunityStage within this opportunity's own
    ''' SalesProcess.
    ''' </summary>
    Function ValidOpportunityStageSet() As Boolean
        Return SalesProcessDetails.SalesStages.Any(Function(obj) obj.Id = OpportunityStage And obj.Processable And obj.SalesProcess = Me.SalesProcess)
    End Function

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

        ' AndAlso binds tighter than OrElse, so the status is locked when the record is not new
        ' and was not loaded as OpenOpportunity, or whenever WonOn or LostOn is set. A new
        ' opportunity without those dates passes this check, and the decision is left to the base
        ' class.
        If propertyName.Equals(_StatusProperty.Name) AndAlso (Not IsNew AndAlso OriginalStatus <> SaleStatus.OpenOpportunity OrElse WonOn.HasValue OrElse LostOn.HasValue) Then
            Return False
        ElseIf propertyName.Equals(_OpportunityStageProperty.Name) Then
            Return SalesProcess > 0
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If

    End Function

#End Region

#Region "   Business Rules  "

    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()

        ValidationRules.AddRule(AddressOf ValidateOpportunityStatus, _StatusProperty)
        ValidationRules.AddRule(AddressOf ValidOpportunityStage, _OpportunityStageProperty, 1)
        ValidationRules.AddRule(AddressOf SetOpportunityStage, _SalesProcessProperty, 1)

    End Sub

    Private Shared Function ValidateOpportunityStatus(target As Opportunity, e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

        If e.PropertyName.Equals(_StatusProperty.Name) AndAlso target.OriginalStatus = SaleStatus.OpenOpportunity Then
            ' An opportunity loaded as OpenOpportunity that already holds a WonOn or LostOn date
            ' fails any change to its status.
            If (target.LostOn.HasValue Or target.WonOn.HasValue) Then
                e.Description = "Cannot change the status of a opportunity that is already won or lost"
                Return False
            End If
        End If

        Return True

    End Function

    Private Shared Function ValidOpportunityStage(target As Opportunity, e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

        ' A stage from another process fails the first check and a Lead-type stage fails the
        ' second. Otherwise the Probability of the matching Opportunity-type stage is copied onto
        ' the opportunity; for example, choosing a stage with Probability 40 sets Probability to
        ' 40.
        If Not target.SalesProcessDetails.SalesStages.Any(Function(obj) obj.SalesProcess = target.SalesProcess AndAlso obj.Id = target.OpportunityStage) Then
            e.Description = "Invalid stage selection for sales process"
            Return False
        ElseIf target.SalesProcessDetails.SalesStages.Any(Function(obj) obj.SalesProcess = target.SalesProcess AndAlso obj.Id = target.OpportunityStage AndAlso obj.StageType = StageType.Lead) Then
            e.Description = "Invalid stage type for sales process"
            Return False
        Else
            target.Probability = target.SalesProcessDetails.SalesStages.First(Function(obj) obj.SalesProcess = target.SalesProcess AndAlso obj.Id = target.OpportunityStage AndAlso obj.StageType = StageType.Opportunity).Probability
            Return True
        End If

    End Function

    Private Shared Function SetOpportunityStage(target As Opportunity, e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

        ' Takes the opportunity stage with the lowest SortOrder in the new process, so a process
        ' change restarts at its first stage, if it has one.
        Dim firstStage = target.SalesProcessDetails.SalesStages.OrderBy(Function(o) o.SortOrder).Where(Function(obj) obj.SalesProcess = target.SalesProcess _
                                                                                                    AndAlso obj.StageType = StageType.Opportunity).FirstOrDefault
        ' If the new process has no Opportunity-type stage, OpportunityStage keeps its old value
        ' and the rule still reports valid.
        If firstStage IsNot Nothing Then target.OpportunityStage = firstStage.Id

        Return True

    End Function

#End Region

End Class
End Namespace
