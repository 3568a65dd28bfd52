' Maps each code to a level-1 general ledger account as a CSLA child object. It is fetched from a
' data reader, edited only through its Account property and saved back through a stored procedure.
' Changing Account runs the ValidAccount rule. That rule reads lazily loaded segment details and
' compares them with the recommended account type that was loaded at fetch. Create, insert and
' delete all throw, so rows can only be read and updated; updates go through Child_Update into
' DoInsertUpdate.
Imports Csla
Imports Calvefen.Vision.Platform.Validation

Namespace RENBEVIK
  <Serializable>
  Public NotInheritable Class AccountMap
    Inherits Core.CalvefenGeneralBusinessBase(Of AccountMap)

#Region "Properties"
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
      RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code() As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
      RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

    Private Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = _
     RegisterProperty(Of Integer)(Function(c) c.Account)
    <Required()>
    Public Property Account() As Integer
      Get
        Return GetProperty(_AccountProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_AccountProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _AccountDetailsProperty As _
     PropertyInfo(Of Vision.Platform.GeneralLedger.SegmentDetailInfo) = RegisterProperty(Of GeneralLedger.SegmentDetailInfo) _
                                                                        (Function(c) c.AccountDetails)
    ''' <summary>
    ''' Loads the segment details on first read and reloads them whenever the cached Id no longer
    ''' matches Account, so rule checks after an Account change see the new segment instead of the
    ''' previous one.
    ''' </summary>
    Private ReadOnly Property AccountDetails() As _
      Vision.Platform.GeneralLedger.SegmentDetailInfo
      Get
        If Not FieldManager.FieldExists(_AccountDetailsProperty) OrElse _
                  ReadProperty(_AccountDetailsProperty).Id <> Account Then
          LoadProperty(_AccountDetailsProperty, _
                       GeneralLedger.SegmentDetailInfo.GetObject(Account))
        End If
        Return GetProperty(_AccountDetailsProperty)
      End Get
    End Property

    Private Shared ReadOnly _RecommendedAccountTypeDetailsProperty As _
 PropertyInfo(Of Vision.Platform.GeneralLedger.AccountTypeDetailInfo) = RegisterProperty _
      (Of GeneralLedger.AccountTypeDetailInfo)(Function(c) c.RecommendedAccountTypeDetails)
    Private ReadOnly Property RecommendedAccountTypeDetails() As _
      Vision.Platform.GeneralLedger.AccountTypeDetailInfo
      Get
        Return GetProperty(_RecommendedAccountTypeDetailsProperty)
      End Get
    End Property

    ''' <summary>
    ''' Reaches the Defaults root through the owning AccountMapList; returns Nothing when this item
    ''' is not held in such a list.
    ''' </summary>
    Private ReadOnly Property RootParent() As Defaults
      Get
        Dim lList As AccountMapList = TryCast(Parent, AccountMapList)
        If (lList IsNot Nothing) Then
          Return lList.RootParent
        Else
          Return Nothing
        End If
      End Get
    End Property
#End Region

#Region "Business Rules"
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ValidationRules.AddRule(AddressOf ValidAccount, _AccountProperty)
    End Sub

    Private Shared Function ValidAccount(target As AccountMap, e As Csla.Validation.RuleArgs) As Boolean
      ' Outside the PropertyHasChanged state the rule passes without touching AccountDetails, so
      ' no segment lookup happens then.
      If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then
        Return True
      End If

      ' Checks stop at the first failure, in this order: existence, active, level 1, type match.
      ' An inactive account with the wrong type reports only the inactive message.
      If Not target.AccountDetails.IsValid Then
        e.Description = "Account does not exist"
        Return False
      End If

      If Not target.AccountDetails.Active Then
        e.Description = "Account must be active"
        Return False
      End If

      If target.AccountDetails.SegmentLevel <> GeneralLedger.Segment.SegmentPriorityLevel.Level1 Then
        e.Description = "Account must be level 1"
        Return False
      End If

      ' A type mismatch fails with Warning severity rather than error. For example, account type
      ' Id 3 against recommended Id 5 returns False, and the message names type 5's description.
      If target.AccountDetails.AccountType.Id <> target.RecommendedAccountTypeDetails.Id Then
        e.Description = String.Format("Recommended account type is {0}", target.RecommendedAccountTypeDetails.Description)
        e.Severity = Csla.Validation.RuleSeverity.Warning
        Return False
      End If
      Return True
    End Function
#End Region

#Region "Constructor"
    Private Sub New()
      ' Turns off CSLA's IEditableObject handling for this object, so data-binding edit calls do
      ' not snapshot or restore it.
      DisableIEditableObject = True
    End Sub
#End Region

#Region "DataAccess"
    ''' <summary>
    ''' Shadows the base factory; DataPortal.FetchChild builds the object through the private
    ''' constructor and hands the reader to Child_Fetch.
    ''' </summary>
    Friend Shared Shadows Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As AccountMap
      Return DataPortal.FetchChild(Of AccountMap)(dr)
    End Function

    Protected Overrides Sub Child_Create()
      Throw New InvalidOperationException("Unable to create records. Records can only be updated")
    End Sub

    Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
      With edr
        LoadProperty(_IdProperty, .GetInteger("AccountMapId"))
        LoadProperty(_CodeProperty, .GetString("Code"))
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        ' The recommended type is fixed at fetch, since the property has no setter.
        LoadProperty(_RecommendedAccountTypeDetailsProperty, Vision.Platform.GeneralLedger.AccountTypeDetailInfo.GetObject(.GetInteger("AccountTypeId")))
        ' LoadProperty stores the value without triggering rules, so CheckRules is called
        ' explicitly to evaluate ValidAccount on the fetched account.
        LoadProperty(_AccountProperty, .GetInteger("SegmentId1"))
        CheckRules(_AccountProperty)
      End With
    End Sub

    Private Overloads Sub Child_Insert(ByVal parent As Defaults)
      Throw New InvalidOperationException("Unable to create records. Records can only be updated")
    End Sub

    Private Overloads Sub Child_Update(ByVal parent As Defaults)
      DoInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_DeleteSelf(ByVal parent As Defaults)
      Throw New InvalidOperationException("Unable to delete records. Records can only be updated")
    End Sub

    Private Sub DoInsertUpdate(ByVal parent As Defaults)
      Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[renbevik].[updateAccountMap]"

          With cmd
            .Parameters.AddWithValue("@AccountId", Account)
            ' Id was loaded from AccountMapId at fetch and identifies the existing row being
            ' updated.
            .Parameters.AddWithValue("@AccountMapId", Id)
            .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
            ' Only the date part is sent; the time of day is dropped.
            .Parameters.AddWithValue("@LastModifiedOn", DateTime.Now.Date)
            .Parameters.AddWithValue("@ApplicationKey", "Vision453609U")
            .ExecuteNonQuery()
          End With
        End Using
      End Using

    End Sub
#End Region

  End Class
End Namespace
