' Represents a job-costing line on a sales return: a SalesReturnLine marked as type JC on create
' and fetch, whose project and extended description come from cached job details looked up by the
' line's Account. Location, unit of measure and project cannot be written, and a change of Account
' runs a job check followed by an update of the job-related properties. Factory methods hand off
' to the CSLA data portal, whose child hooks set the JC type and then defer to the base-class
' fetch, save and delete helpers.
Imports System.ComponentModel
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core.Interfaces
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Resources
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Common

Namespace Debtors.Transaction

    <Serializable()>
    Public NotInheritable Class JCSalesReturnLine
        Inherits SalesReturnLine
        Implements IJobDetail

#Region " Properties & Methods "

    ''' <summary>
    ''' Looked up from the cache on every read, keyed by the current Account, so it follows any
    ''' change of account; Shadows hides the base member of the same name instead of overriding it.
    ''' </summary>
    Public Shadows ReadOnly Property JobDetails() As JobCosting.JobDetailInfo Implements IJobDetail.JobDetails
        Get
            Return DetailInfoCache.GetCache.GetObject(Of JobCosting.JobDetailInfo)(Account)
        End Get
    End Property

    Public Overrides Property Project As Integer
        Get
            Return JobDetails.ProjectId
        End Get
        Set(value As Integer)
            ' The incoming value is ignored: the stored project is always reset to the job's
            ' ProjectId, so the project can only change by changing Account.
            LoadProperty(SalesLine(Of SalesReturnLine)._ProjectProperty, JobDetails.ProjectId)
        End Set
    End Property

    Public Overrides ReadOnly Property ExtendedDescription As String
        Get
            Return JobDetails.ExtendedDescription
        End Get
    End Property


#End Region

#Region " Methods "

    ''' <summary>
    ''' Left empty so that no base charge refresh runs for job-costing lines.
    ''' </summary>
    Protected Overrides Sub RefreshCharge()

        'Nothing to see here

    End Sub

#End Region

#Region " Validation "


    ''' <summary>
    ''' Location, unit of measure and project are fixed for job lines, since project follows the
    ''' job; every other property falls back to the base permission check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

        If propertyName.Equals(SalesLine(Of SalesReturnLine)._LocationProperty.Name) OrElse propertyName.Equals(SalesLine(Of SalesReturnLine)._UnitOfMeasureProperty.Name) OrElse propertyName.Equals(SalesLine(Of SalesReturnLine)._ProjectProperty.Name) Then
            Return False
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If

    End Function

    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()

        ValidationRules.AddRule(AddressOf ValidateJob, SalesLine(Of SalesReturnLine)._AccountProperty)
        ' Priority 1 makes this run after the priority-zero ValidateJob on the same Account
        ' change.
        ValidationRules.AddRule(AddressOf UpdateJCRelatedProperties, SalesLine(Of SalesReturnLine)._AccountProperty, 1)
        ' Both quantity fields share one limit rule, so editing either one re-checks it.
        ValidationRules.AddRule(AddressOf MaximumQuantity, SalesLine(Of SalesReturnLine)._QuantityBackOrderProperty)
        ValidationRules.AddRule(AddressOf MaximumQuantity, SalesLine(Of SalesReturnLine)._QuantityReturnProperty)

    End Sub
#End Region

#Region "Constructor"

    Protected Sub New()

    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Passes SalesLineType.JC through to Child_Fetch as the account type.
    ''' </summary>
    Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As JCSalesReturnLine

        Return DataPortal.FetchChild(Of JCSalesReturnLine)(edr, SalesLineType.JC, currencyDetails)

    End Function

    Protected Friend Shared Function NewObject() As JCSalesReturnLine

        Return DataPortal.CreateChild(Of JCSalesReturnLine)()

    End Function

    Protected Friend Shared Function NewObject(source As ISalesTransactionLine) As JCSalesReturnLine

        Return DataPortal.CreateChild(Of JCSalesReturnLine)(source)

    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Create()

        ' The account type is loaded before the base initialization runs.
        LoadProperty(SalesLine(Of SalesReturnLine)._AccountTypeProperty, SalesLineType.JC)
        MyBase.Child_Create()

    End Sub

    Private Sub Child_Create(ByVal source As ISalesTransactionLine)

        LoadProperty(SalesLine(Of SalesReturnLine)._AccountTypeProperty, SalesLineType.JC)
        ' Return and back-order quantities are copied from the source before the source is handed
        ' to the base create.
        LoadProperty(SalesLine(Of SalesReturnLine)._QuantityReturnProperty, source.QuantityReturn)
        LoadProperty(SalesLine(Of SalesReturnLine)._QuantityBackOrderProperty, source.QuantityBackOrder)
        MyBase.Child_Create(source)

    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)

        OnFetch(edr, AccountType, currencyDetails)

    End Sub

    ''' <summary>
    ''' Insert and update share one path; the posted flag is passed on unchanged.
    ''' </summary>
    Private Sub Child_Insert(ByVal parent As SalesReturn, ByVal IsPosted As Boolean)

        OnInsertUpdate(parent, IsPosted)

    End Sub

    Private Sub Child_Update(ByVal parent As SalesReturn, ByVal IsPosted As Boolean)

        OnInsertUpdate(parent, IsPosted)

    End Sub

    Private Sub Child_DeleteSelf(ByVal parent As SalesReturn, ByVal IsPosted As Boolean)

        ' IsPosted is not passed on; only the parent reaches the delete helper.
        OnDeleteSelf(parent)

    End Sub

#End Region

    End Class
End Namespace
