' Represents a general ledger line on a service action template. The account is checked against
' cached account details, and when the account changes the line's description is copied from that
' account. Account details come from a shared detail cache keyed by the Account value, so each
' rule call reads them fresh instead of storing them. Instances are built only through the
' data-portal child factories, which stamp the line type as GL before the base creation logic
' runs. Saving and deleting defer to the base insert/update and delete routines.
Imports Csla
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service

<Serializable()> _
Public NotInheritable Class GLServiceActionTemplateLine
    Inherits ServiceActionTemplateLine
    Implements IAccountDetail

#Region " Business Properties & Methods "

    ''' <inheritdoc />
    Public ReadOnly Property AccountDetails() As AccountDetailInfo Implements IAccountDetail.AccountDetails
        Get
            ' Looked up from the shared cache by the current Account id on every read, so the
            ' result follows any change to Account.
            Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(Account)
        End Get
    End Property

#End Region

#Region " Business Rules "

    ''' <inheritdoc />
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        ' Cost, unit cost, unit charge and charge are always writable on a GL line; every other
        ' property falls back to the base class's write rules.
        Select Case propertyName
            Case _CostProperty.Name, _UnitCostProperty.Name
                Return True
            Case _UnitChargeProperty.Name, _ChargeProperty.Name
                Return True
            Case Else
                Return MyBase.CanWriteProperty(propertyName)
        End Select
    End Function
    
    ''' <inheritdoc />
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' Account validation runs at priority 0 and the description update at priority 1, so the
        ' update comes after the account checks; the tax code rule uses the default priority.
        Me.ValidationRules.AddRule(Of GLServiceActionTemplateLine)(AddressOf ValidateAccount, _AccountProperty, 0)
        Me.ValidationRules.AddRule(Of GLServiceActionTemplateLine)(AddressOf UpdateGLRelatedProperties, _
                                                         _AccountProperty, 1)
        Me.ValidationRules.AddRule(Of GLServiceActionTemplateLine)(AddressOf CommonRules.ValidTaxCode, _TaxCodeProperty)
    End Sub

    ''' <summary>
    ''' Updates properties relating to the GL account
    ''' </summary>
    ''' <param name="target">Object</param>
    ''' <param name="e">Argument</param>
    ''' <returns>True</returns>
    Public Shared Function UpdateGLRelatedProperties(ByVal target As GLServiceActionTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

        ' Any RuleState other than Undefined makes this rule a no-op that still reports success,
        ' so it never breaks the object.
        If (target.RuleState <> Csla.ApplicationContext.RuleContextModes.Undefined) Then
            Return True
        End If

        ' Only a changed account overwrites the description; while the account field is not dirty,
        ' an edited description is left alone.
        If target.FieldManager.IsFieldDirty(_AccountProperty) Then
            target.Description = target.AccountDetails.Description
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and return at the first failure, so an inactive bank account
    ''' reports the bank message, not the inactive one.
    ''' </summary>
    Private Shared Function ValidateAccount(ByVal target As GLServiceActionTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
        If Not target.AccountDetails.IsValid Then
            e.Description = "This account does not exist"
            Return False
        End If
        If target.AccountDetails.AccountType.IsBank Then
            e.Description = "This account is a bank and cannot be used for general ledger line transactions"
            Return False
        End If
        If target.AccountDetails.AccountType.IsCreditCard Then
            e.Description = "This account is a credit card and cannot be used for general ledger line transactions"
            Return False
        End If
        If Not target.AccountDetails.IsActive Then
            e.Description = "This account is inactive"
            Return False
        End If
        If Not target.AccountDetails.AllowService Then
            e.Description = "This account is not flagged for service transactions"
            Return False
        End If
        Return True
    End Function

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Protected constructor to restrict direct instantiation
    ''' </summary>
    Protected Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Factory Methods "

    Protected Friend Overloads Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader) As GLServiceActionTemplateLine
        Return DataPortal.FetchChild(Of GLServiceActionTemplateLine)(edr)
    End Function

    Protected Friend Overloads Shared Function NewObject() As GLServiceActionTemplateLine
        Return DataPortal.CreateChild(Of GLServiceActionTemplateLine)()
    End Function

    Protected Friend Overloads Shared Function GetObject(source As ServiceActionTemplateLine) As GLServiceActionTemplateLine
        ' A missing source yields a fresh blank GL line instead of a copy.
        If source Is Nothing Then Return NewObject()
        Return DataPortal.CreateChild(Of GLServiceActionTemplateLine)(source)
    End Function

#End Region

#Region " Data Access "

    Protected Overloads Sub Child_Create()
        ' LoadProperty sets the GL line type without running authorization or rules, before the
        ' base creation logic runs.
        LoadProperty(_LineTypeProperty, ServiceLineType.GL)
        MyBase.Child_Create()
    End Sub

    Protected Overloads Sub Child_Create(source As ServiceActionTemplateLine)
        LoadProperty(_LineTypeProperty, ServiceLineType.GL)
        MyBase.Child_Create(source)
    End Sub

    Public Shadows Sub Child_Insert(ByVal Parent As ServiceActionTemplate)
        ' Insert and update share one routine; the data portal finds these methods by name and
        ' passes in the parent template.
        OnInsertUpdate(Parent)
    End Sub

    Public Shadows Sub Child_Update(ByVal Parent As ServiceActionTemplate)
        OnInsertUpdate(Parent)
    End Sub

    Public Shadows Sub Child_DeleteSelf(Parent As ServiceActionTemplate)
        OnDeleteSelf(Parent)
    End Sub

#End Region

End Class
End Namespace
