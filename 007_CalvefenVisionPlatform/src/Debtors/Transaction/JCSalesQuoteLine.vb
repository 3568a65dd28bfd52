' Models a sales quote line whose account is a job, built like the job sales order line: job
' details from the shared cache keyed by Account give the project and extended description.
' Location, unit of measure and project are reported as not writable. RefreshCharge is left empty,
' so a quote line never takes its charge or unit cost from the job. Rules check the job before
' refreshing job fields, and the factories and persistence set the JC line type and pass work to
' the base class with the owning SalesQuote.
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.UnitManagement
Namespace Debtors.Transaction

<Serializable()> _
Public NotInheritable Class JCSalesQuoteLine
    Inherits SalesQuoteLine
    Implements IJobDetail

    Public ReadOnly Property JobDetails() As JobDetailInfo Implements IJobDetail.JobDetails
        Get
            Return Core.DetailInfoCache.GetCache.GetObject(Of JobDetailInfo)(Me.Account)
        End Get
    End Property

    ''' <summary>
    ''' The setter ignores the value given and stores the job's project id, so the field always
    ''' follows the job.
    ''' </summary>
    Public Overrides Property Project() As Integer
        Get
            Return Me.JobDetails.ProjectId
        End Get
        Set(ByVal value As Integer)
            LoadProperty(_ProjectProperty, Me.JobDetails.ProjectId)
        End Set
    End Property

    Public Overrides ReadOnly Property ExtendedDescription() As String
        Get
            Return JobDetails.ExtendedDescription
        End Get
    End Property


#Region " Charge Calculations "

    ''' <summary>
    ''' With this override empty, charge and unit cost on a quote keep whatever the base class or
    ''' the user sets.
    ''' </summary>
    Protected Overrides Sub RefreshCharge()
        ' we don't update the job charges until the order status is past Authorised
    End Sub

#End Region

    ''' <summary>
    ''' Exact, case-sensitive name checks lock location, unit of measure and project; every other
    ''' property defers to the base.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

        If propertyName.Equals(_LocationProperty.Name) Then
            Return False
        ElseIf propertyName.Equals(_UnitOfMeasureProperty.Name) Then
            Return False
        ElseIf propertyName.Equals(_ProjectProperty.Name) Then
            Return False
        End If

        Return MyBase.CanWriteProperty(propertyName)

    End Function

    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()

        ' Priority 0 validation runs before the priority 1 update, so job fields are filled only
        ' after the job has been checked.
        ValidationRules.AddRule(AddressOf ValidateJob, _AccountProperty, 0)
        ValidationRules.AddRule(AddressOf UpdateJCRelatedProperties, _AccountProperty, 1)
        ValidationRules.AddRule(AddressOf MaximumQuantity, _QuantityOrderProperty)

    End Sub

#Region " C o n s t r u c t o r s "

    Protected Sub New()
        ' must use factory methods
        MyBase.New()
    End Sub

    Protected Friend Overloads Shared Function GetObject(ByVal edr As Data.ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As JCSalesQuoteLine
        ' only selects within the transaction object
        Return DataPortal.FetchChild(Of JCSalesQuoteLine)(edr, SalesLineType.JC, currencyDetails)
    End Function

    Protected Friend Overloads Shared Function NewObject() As JCSalesQuoteLine
        ' only selects within the transaction object
        Return DataPortal.CreateChild(Of JCSalesQuoteLine)()
    End Function

    Protected Friend Overloads Shared Function NewObject(ByVal source As ISalesTransactionLine) As JCSalesQuoteLine
        Return DataPortal.CreateChild(Of JCSalesQuoteLine)(source)
    End Function

#End Region

#Region " D a t a   A c c e s s "

    ''' <summary>
    ''' The JC type is loaded without running rules, ahead of the base create.
    ''' </summary>
    Private Overloads Sub Child_Create()
        LoadProperty(_AccountTypeProperty, SalesLineType.JC)
        MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Only the quantity is copied from the source; the base create handles the rest.
    ''' </summary>
    Private Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)
        LoadProperty(_AccountTypeProperty, SalesLineType.JC)
        LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

        MyBase.Child_Create(source)

    End Sub

    Private Overloads Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader, ByVal AccountType As SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)
        OnFetch(edr, AccountType, currencyDetails)
    End Sub

    ''' <summary>
    ''' The DataPortal passes the owning SalesQuote; insert and update share OnInsertUpdate.
    ''' </summary>
    Private Overloads Sub Child_Insert(ByVal parent As SalesQuote)
        OnInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_Update(ByVal parent As SalesQuote)
        OnInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_DeleteSelf(ByVal parent As SalesQuote)
        OnDeleteSelf(parent)
    End Sub


#End Region

End Class

End Namespace
