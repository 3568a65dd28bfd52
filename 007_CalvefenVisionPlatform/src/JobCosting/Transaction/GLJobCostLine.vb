' Represents a job cost line that charges a general ledger account rather than a product. Account
' details come from the shared detail cache, and validation rules check and react to the chosen
' account. When the line is posted, it adds an auto-posting against the purchases control account,
' its own GL posting, and a job ledger cost posting. The factory methods go through the CSLA data
' portal, which calls the Child_ methods. Those methods stamp the GL line type before the base
' class initialises the line, and they route insert, update and delete to shared base routines.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction
Imports Csla
Imports Csla.Validation

Namespace JobCosting.Transaction

    <Serializable()> _
    Public NotInheritable Class GLJobCostLine

        Inherits JobCostLine

        Implements IAccountDetail

#Region " Constructors "

        Protected Sub New()
        End Sub

#End Region

#Region " General Ledger "

#Region " Main Properties "

        Public ReadOnly Property AccountDetails() As AccountDetailInfo Implements IAccountDetail.AccountDetails
            Get
                ' The details are looked up in the cache on every call, keyed by the current
                ' Account value. Each account rule below reads through this property, so it
                ' reflects a newly set account straight away.
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(Me.Account)
            End Get
        End Property

#End Region

#Region " Transaction "

        Friend Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As System.Collections.Generic.List(Of Core.Transaction.IPostGLTransactionLine))

            ' The base class adds its postings first, and this line's postings are appended after
            ' them in both lists.
            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)

            ' BaseCost goes in the first amount slot here and in the second slot for the account
            ' posting below, so the two entries mirror each other. A blank or whitespace
            ' transaction number or reference on the line falls back to the root parent's value.
            AutoPostings.Add(GLPosting.NewObject(PurchasesControl.Id, _
                                                 BaseCost, 0D, _
                                                 "AUTOPOSTING", _
                                                 If(System.String.IsNullOrWhiteSpace(Me.TransactionNumber), Me.RootParent.TransactionNumber, Me.TransactionNumber), _
                                                 If(System.String.IsNullOrWhiteSpace(Me.Reference), Me.RootParent.Reference, Me.Reference), _
                                                 Me.RootParent.TransactionDate, _
                                                 Me.RootParent.TransactionType, Project))

            ' Unlike the auto-posting, this passes the line's Reference as it is, with no
            ' fallback, and always takes the transaction number from the root parent.
            Postings.Add(GLPosting.NewObject(Me.Account, _
                                             0D, Me.BaseCost, _
                                             Me.Description, _
                                             Me.Reference, _
                                             Me.RootParent.TransactionNumber, _
                                             Me.RootParent.TransactionDate, _
                                             Me.RootParent.TransactionType, Project))

        End Sub

#End Region

#End Region

#Region " Job Costing "

#Region " Transaction "

        Protected Friend Overrides Sub AddJobLedgerPostings(ByVal Postings As System.Collections.Generic.List(Of Core.Transaction.IPostJCTransactionLine))

            MyBase.AddJobLedgerPostings(Postings)

            ' The job, transaction number, reference, date and transaction id come from the root
            ' parent. Both transaction type arguments are fixed to JobCost, whatever the root's
            ' own TransactionType is. The line's Id ties the job ledger entry back to this line.
            Postings.Add(JCPosting.NewAccountCost(Me.RootParent.Job, _
                                                  Me.Account, _
                                                  Me.Id, _
                                                  Me.Quantity, Me.BaseCost, 0D, _
                                                  Me.Charge, Me.Description, _
                                                  Me.RootParent.TransactionNumber, _
                                                  Me.RootParent.Reference, _
                                                  Me.RootParent.TransactionDate, _
                                                  Core.Enumerations.TransactionType.JobCost, _
                                                  Me.CostCentre, Me.Stage, Me.CostCategory, Me.RootParent.TransactionId, _
                                                  Core.Enumerations.TransactionType.JobCost))

        End Sub

#End Region

#End Region

#Region " Static Lifetime Management "

        Protected Friend Shared Shadows Function NewObject() As GLJobCostLine

            Return DataPortal.CreateChild(Of GLJobCostLine)()

        End Function

        Protected Friend Shared Shadows Function GetObject(ByVal source As IJobTransactionLine) As GLJobCostLine

            ' A missing source yields a blank new line instead of a copy.
            If source Is Nothing Then
                Return NewObject()
            Else
                Return DataPortal.CreateChild(Of GLJobCostLine)(source)
            End If

        End Function

        Protected Friend Shared Shadows Function GetObject(ByVal edr As ExtendedSafeDataReader) As GLJobCostLine

            ' Passing JobLineType.GL tells Child_Fetch and OnFetch which kind of line is being
            ' read.
            Return DataPortal.FetchChild(Of GLJobCostLine)(edr, Core.Enumerations.JobLineType.GL)

        End Function

#End Region

#Region " Update Control "

        ''' <summary>
        ''' Cost category and reference stay editable even where the base class would refuse. Every
        ''' other property defers to the base class's write rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            'The cost category and reference can always be changed.
            If propertyName.Equals(_CostCategoryProperty.Name) Then
                Return True
            End If

            If propertyName.Equals(_ReferenceProperty.Name) Then
                Return True
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' The two account checks use the default priority, and UpdateGLRelatedProperties is
            ' registered at priority 1 so it runs after them.
            ValidationRules.AddRule(AddressOf ValueRequired, _AccountProperty)
            ValidationRules.AddRule(AddressOf ValidateAccount, _AccountProperty)
            ValidationRules.AddRule(AddressOf UpdateGLRelatedProperties, _AccountProperty, 1)

            ValidationRules.AddRule(AddressOf ValueRequired, _ReferenceProperty)

        End Sub

        ''' <summary>
        ''' This rule only updates related properties and returns True on every path, so it never
        ''' breaks the object. It acts only when the Account field is dirty: it copies the account's
        ''' description onto the line. When Markup is zero, it also runs the base
        ''' CostCategoryChanged rule with the same arguments.
        ''' </summary>
        Public Shared Function UpdateGLRelatedProperties(ByVal target As GLJobCostLine, ByVal e As RuleArgs) As Boolean

            If target.RuleState Then Return True

            If target.FieldManager.IsFieldDirty(JobLine(Of JobCostLine)._AccountProperty) Then
                target.Description = target.AccountDetails.Description
                If target.Markup = 0D Then
                    CostCategoryChanged(target, e)
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' The checks run in a fixed order, and the first failure sets the message and stops. For
        ''' example, an inactive bank account reports the bank message, not the inactive one.
        ''' </summary>
        Private Shared Function ValidateAccount(ByVal target As GLJobCostLine, ByVal e As RuleArgs) As Boolean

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
            If Not target.AccountDetails.AllowJobs Then
                e.Description = "This account is not flagged for job transactions"
                Return False
            End If

            Return True

        End Function

#End Region

#Region " Life Time Management "

        ''' <summary>
        ''' LoadProperty sets the line type without running rules or permission checks. It comes
        ''' before the base Child_Create so that the base initialisation already sees a GL line.
        ''' </summary>
        Private Overloads Sub Child_Create()

            Me.LoadProperty(_AccountTypeProperty, Core.Enumerations.JobLineType.GL)
            MyBase.Child_Create()

        End Sub

        Private Overloads Sub Child_Create(ByVal source As IJobTransactionLine)

            ' The parameterless create runs first, so the GL type and base defaults are in place
            ' before the source line's values are copied over them.
            Child_Create()
            MyBase.Child_Create(source)

        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As Core.Enumerations.JobLineType)

            OnFetch(edr, AccountType)

        End Sub

        ''' <summary>
        ''' Insert and update share one routine, and the posted flag is passed through.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As JobCost, ByVal IsPosted As Boolean)

            OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Overloads Sub Child_Update(ByVal parent As JobCost, ByVal IsPosted As Boolean)

            OnInsertUpdate(parent, IsPosted)

        End Sub

        ''' <summary>
        ''' The posted flag is accepted to match the insert and update signatures but is not passed
        ''' to OnDeleteSelf.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(ByVal parent As JobCost, ByVal IsPosted As Boolean)

            OnDeleteSelf(parent)

        End Sub

#End Region

    End Class

End Namespace
