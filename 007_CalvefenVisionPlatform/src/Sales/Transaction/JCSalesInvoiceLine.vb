' Invoice line for job costing that ties the line's account to a job, whose details come from a
' shared cache. The line's project is fixed to the job's project, and its cost comes from the
' job's offsets. DoProcess loads the offsets and base unit cost, and validation rules fire when
' the account or order quantity changes. The Child_ methods are data portal entry points: they set
' the line type to JC and hand persistence to OnFetch, OnInsertUpdate and OnDeleteSelf.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.Debtors.Transaction

Namespace Sales.Transaction


    <Serializable()> _
    Public NotInheritable Class JCSalesInvoiceLine

        Inherits SalesInvoiceLine
        Implements IJobDetail

#Region " Model "

        ''' <summary>
        ''' Holds the job offsets loaded by DoProcess; it has no setter, so only LoadProperty fills
        ''' it.
        ''' </summary>
        Private Shared ReadOnly _OffsetsProperty As PropertyInfo(Of JobOffsetList) = RegisterProperty(Of JobOffsetList)(GetType(JCSalesInvoiceLine), New PropertyInfo(Of JobOffsetList)("Offsets"))
        Public ReadOnly Property JobDetails As JobDetailInfo Implements IJobDetail.JobDetails
            Get
                ' Looked up from the cache by Account on every read, so a change of account is
                ' seen at once.
                Return DetailInfoCache.GetCache().GetObject(Of JobDetailInfo)(Me.Account)
            End Get
        End Property
        Public ReadOnly Property Offsets As JobOffsetList
            Get
                Return GetProperty(_OffsetsProperty)
            End Get
        End Property

        Public Overrides Property Project() As Integer
            Get
                ' Read from the job details rather than the stored field, so the project cannot
                ' differ from the job's.
                Return JobDetails.ProjectId
            End Get
            Set(ByVal value As Integer)
                ' ignore projectId parameter -- we must always store the project Id from the jobdetailinfo
                LoadProperty(_ProjectProperty, JobDetails.ProjectId)
            End Set
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return JobDetails.ExtendedDescription
            End Get
        End Property
#End Region

#Region " Business Rules "

        Public Overrides Sub DoProcess()
            MyBase.DoProcess()
            ' Equals with one argument compares this line with the first JC line on the invoice
            ' for the same account with positive quantity. Only that first line carries the job's
            ' offsets, so two lines for one job do not both take its cost. The positive-quantity
            ' check also guards the division below.
            If 0 < Me.Quantity AndAlso Equals(RootParent.Lines.Cast(Of ISalesTransactionLine).FirstOrDefault(Function(o) (o.AccountType = SalesLineType.JC) AndAlso o.Account = Account AndAlso 0 < o.Quantity)) Then
                LoadProperty(_OffsetsProperty, JobOffsetList.GetList(Account))
                ' For example, offsets summing 150 on a quantity of 3 give a base unit cost of 50.
                LoadProperty(_BaseUnitCostProperty, Offsets.Sum(Function(o) o.Amount) / Quantity)
            Else
                ' Lines that are not the first match, or have zero or negative quantity, get an
                ' empty offset list and zero cost.
                LoadProperty(_OffsetsProperty, JobOffsetList.NewList)
                LoadProperty(_BaseUnitCostProperty, 0D)
            End If

        End Sub

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Location, unit of measure and project are locked, because the job drives them; every
            ' other property defers to the base rules.
            If propertyName.Equals(_LocationProperty.Name) OrElse _
                propertyName.Equals(_UnitOfMeasureProperty.Name) OrElse _
                propertyName.Equals(_ProjectProperty.Name) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' CSLA runs lower priority numbers first: the job is validated at 0, the stop-invoice
            ' check runs at 1, and related properties are updated at 2.
            With ValidationRules
                .AddRule(Of JCSalesInvoiceLine)(AddressOf ValidateJob, _AccountProperty, 0)
                .AddRule(Of JCSalesInvoiceLine)(AddressOf UpdateJCRelatedProperties, _AccountProperty, 2)
                .AddRule(Of JCSalesInvoiceLine)(AddressOf MaximumQuantity, _QuantityOrderProperty)
                .AddRule(Of JCSalesInvoiceLine)(AddressOf StopInvoicesValidated, _AccountProperty, 1)
            End With

        End Sub

        Private Shared Function StopInvoicesValidated(target As JCSalesInvoiceLine, e As RuleArgs) As Boolean

            ' A job flagged to stop invoices breaks the rule on the account; the message includes
            ' the hold reason when one is given.
            If target.JobDetails.StopInvoices Then

                If target.JobDetails.HoldReason.Trim <> String.Empty Then

                    e.Description = String.Format("Job is flagged to stop invoices! {0} Reason: {1}", Environment.NewLine, target.JobDetails.HoldReason)

                Else
                    e.Description = "Job is flagged to stop invoices!"
                End If

                ' Returning False marks the rule broken, which shows e.Description against the
                ' account.
                Return False
            End If

            Return True

        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected so that the data portal factories below create instances.
        ''' </summary>
        Protected Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        Protected Friend Shared Function GetObject(edr As Core.Data.ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As JCSalesInvoiceLine
            Return DataPortal.FetchChild(Of JCSalesInvoiceLine)(edr, SalesLineType.JC, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As JCSalesInvoiceLine
            Return DataPortal.CreateChild(Of JCSalesInvoiceLine)()
        End Function

        Protected Friend Shared Function NewObject(source As ISalesTransactionLine) As JCSalesInvoiceLine
            Return DataPortal.CreateChild(Of JCSalesInvoiceLine)(source)
        End Function

        Private Sub Child_Create()
            ' The account type is set before the base create, so the base works with a JC line.
            LoadProperty(_AccountTypeProperty, SalesLineType.JC)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.JC)
            ' The three quantities are copied from the source before the base create copies the
            ' rest.
            LoadProperty(_QuantityInvoiceProperty, source.QuantityInvoice)
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            MyBase.Child_Create(source)
        End Sub

        ''' <summary>
        ''' Shadows hides the base class's portal methods, so the data portal calls these JC
        ''' versions for this type.
        ''' </summary>
        Private Shadows Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader,
                              AccountType As Enumerations.SalesLineType,
                              currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Shadows Sub Child_Insert(parent As SalesInvoice, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Shadows Sub Child_Update(parent As SalesInvoice, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Shadows Sub Child_DeleteSelf(parent As SalesInvoice, IsPosted As Boolean)
            ' Only the parent is passed on; OnDeleteSelf does not take the posted flag.
            OnDeleteSelf(parent)
        End Sub

#End Region

    End Class
End Namespace
