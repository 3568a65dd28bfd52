' Models a service-action line charged straight to a general ledger account, and checks, posts and
' persists it. Its account details come from a shared cache keyed by the line's Account and are
' read again on every access. The validation rules use them to reject unsuitable accounts and to
' copy the account description onto the line. When the parent service action posts, each line adds
' a matching pair of general ledger entries plus one service ledger cost entry. All values come
' from the line and its root parent.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.GeneralLedger
Imports System.Collections.Generic
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction
Imports Csla

Namespace Service.Transaction

    <Serializable()> _
    Public NotInheritable Class GLServiceActionLine
        Inherits ServiceActionLine
        Implements IAccountDetail

#Region "Properties"

        ''' <summary>
        ''' Looked up in the shared cache on every read, so it always reflects the current Account
        ''' value.
        ''' </summary>
        Public ReadOnly Property AccountDetails() As AccountDetailInfo Implements IAccountDetail.AccountDetails
            Get
                Dim Caches As DetailInfoCache = DetailInfoCache.GetCache
                Return Caches.GetObject(Of AccountDetailInfo)(Account)
            End Get
        End Property

        ''' <summary>
        ''' Cost stays editable on these lines.
        ''' </summary>
        Public Overrides ReadOnly Property AllowEditCost() As Boolean
            Get
                Return True
            End Get
        End Property


#End Region

#Region "Overrides"

        ''' <summary>
        ''' Base postings are added first. The cost then posts as a balanced pair. For BaseCost 50,
        ''' the service group's purchases control account gets (50, 0) in the automatic list and the
        ''' line's account gets (0, 50) in the regular list.
        ''' </summary>
        Friend Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As Core.Transaction.AutoPostingList, ByVal Postings As System.Collections.Generic.List(Of Core.Transaction.IPostGLTransactionLine))
            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)
            With Me.RootParent

                'Gl Posting to purchases control account
                AutoPostings.Add(Core.Transaction.GLPosting.NewObject(.ServiceItemDetails.ServiceGroup.PurchasesControl.Id, Me.BaseCost, 0, "AUTOPOSTING", .TransactionNumber, "", .TransactionDate, TransactionType.ServiceAction, Me.Project))
                'Gl Posting to Account
                Postings.Add(Core.Transaction.GLPosting.NewObject(Me.Account, 0, Me.BaseCost, Me.Description, Me.Reference, .TransactionNumber, .TransactionDate, TransactionType.ServiceAction, Me.Project))

            End With
        End Sub

        ''' <summary>
        ''' Adds one service ledger cost entry against the root's service request, carrying this
        ''' line's quantity, cost and charge.
        ''' </summary>
        Protected Friend Overrides Sub AddServiceLedgerPostings(ByVal postings As List(Of Core.Transaction.IPostSVTransactionLine))
            With RootParent
                postings.Add(Core.Transaction.SVPosting.NewAccountCost(.ServiceRequest, Account, Id, Quantity, BaseCost, 0, Charge, Description, .TransactionNumber, .Reference, .TransactionDate, TransactionType.ServiceAction, .Id, TransactionType.ServiceAction))
            End With
        End Sub
#End Region

#Region "Security Administration"

        ''' <summary>
        ''' Reference and transaction number can be written only while the root parent is
        ''' unprocessed. Other properties fall through to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Select Case propertyName
            Case _ReferenceProperty.Name
                Return Not Me.RootParent.IsProcessed
            Case _ReferenceProperty.Name, _TransactionNumberProperty.Name
                Return Not Me.RootParent.IsProcessed
            Case Else
                Return MyBase.CanWriteProperty(propertyName)
            End Select
        End Function


#End Region

#Region "Validation Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Priority 0 runs before the description update at priority 1, so the account is
            ' checked before its details are copied.
            ValidationRules.AddRule(Of GLServiceActionLine)(AddressOf ValidateAccount, _AccountProperty, 0)
            ValidationRules.AddRule(Of GLServiceActionLine)(AddressOf UpdateGLRelatedProperties, _AccountProperty, 1)
            ValidationRules.AddRule(Of GLServiceActionLine)(AddressOf ValueRequired, _ReferenceProperty, 0)
        End Sub


        ''' <summary>
        ''' Does nothing unless RuleState is zero. It never fails, so it only copies data and
        ''' reports no error.
        ''' </summary>
        Public Shared Function UpdateGLRelatedProperties(ByVal target As GLServiceActionLine, ByVal e As RuleArgs) As Boolean
            If Not target.RuleState = 0 Then
                Return True
            End If

            ' The description is overwritten only when Account itself has changed, so a
            ' hand-edited description survives other rule runs.
            If target.FieldManager.IsFieldDirty(_AccountProperty) Then
                target.Description = target.AccountDetails.Description
            End If

            Return True
        End Function

        ''' <summary>
        ''' Checks are ordered, and the first one that fails supplies the message. An account must
        ''' exist, must be neither a bank nor a credit card, must be active and must allow service
        ''' transactions.
        ''' </summary>
        Private Shared Function ValidateAccount(ByVal target As GLServiceActionLine, ByVal e As RuleArgs) As Boolean
            ' Lines on a processed root skip checking. A missing root parent counts as
            ' unprocessed.
            If If(target.RootParent?.IsProcessed, False) Then Return True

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

#Region " Factory Methods "

        Protected Friend Shared Shadows Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal IsPosted As Boolean) As GLServiceActionLine
            Return DataPortal.FetchChild(Of GLServiceActionLine)(edr, IsPosted)
        End Function

        Protected Friend Shared Shadows Function NewObject() As GLServiceActionLine
            Return DataPortal.CreateChild(Of GLServiceActionLine)()
        End Function

        ''' <summary>
        ''' A missing source gives a blank new line instead of a copy.
        ''' </summary>
        Protected Friend Shared Shadows Function GetObject(source As IServiceActionLine) As GLServiceActionLine
            If source Is Nothing Then
                Return NewObject()
            Else
                Return DataPortal.CreateChild(Of GLServiceActionLine)(source)
            End If
        End Function

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' The GL line type is loaded before base creation runs.
        ''' </summary>
        Protected Shadows Sub Child_Create()
            LoadProperty(_LineTypeProperty, ServiceLineType.GL)
            MyBase.Child_Create()
        End Sub
        Protected Shadows Sub Child_Create(ByVal source As ServiceActionLine)
            LoadProperty(_LineTypeProperty, ServiceLineType.GL)
            MyBase.Child_Create(source)
        End Sub

#End Region

#Region " Child Data Access "

        ''' <summary>
        ''' Insert and update share one persistence path.
        ''' </summary>
        Public Shadows Sub Child_Insert(ByVal Parent As ServiceAction, ByVal IsPosted As Boolean)
            Me.OnInsertUpdate(Parent, IsPosted)
        End Sub
        Public Shadows Sub Child_Update(ByVal Parent As ServiceAction, ByVal IsPosted As Boolean)
            Me.OnInsertUpdate(Parent, IsPosted)
        End Sub
        ''' <summary>
        ''' Deletion hands off only the parent. The posted flag is not passed on.
        ''' </summary>
        Public Shadows Sub Child_DeleteSelf(ByVal Parent As ServiceAction, ByVal IsPosted As Boolean)
            Me.OnDeleteSelf(Parent)
        End Sub
#End Region

    End Class

End Namespace
