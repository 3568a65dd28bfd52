' A meter billing line on a sales order, built on SalesOrderLine. Account keys the meter billing
' detail and Account2 keys the service item, and both are looked up through DetailInfoCache. When
' the billing detail is valid, RefreshCharge turns its actual charge into the line's charge. New
' lines are typed SB with quantity 1, and fetched lines take Account2 from the billing detail's
' service item. Location and unit of measure cannot be written.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Service.Transaction

Namespace Debtors.Transaction

    ''' <summary>
    ''' Sales Order Meter Billing Line
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SBSalesOrderLine

        Inherits SalesOrderLine
        Implements IMeterBillingDetail

#Region "Business Properties and Methods"

#Region "Properties"


#Region "Service Item"

        Public ReadOnly Property ServiceItemDetails() As Service.ServiceItemDetailInfo
            Get
                ' Account2 is not read from the stored row. Child_Fetch derives it from the meter
                ' billing detail, so this lookup follows that detail's service item.
                Return DetailInfoCache.GetCache.GetObject(Of Service.ServiceItemDetailInfo)(Me.Account2)
            End Get
        End Property


#End Region

#Region "MeterBillingData"

        Public ReadOnly Property MeterBillingDetails() As Service.MeterBillingLineDetailInfo Implements IMeterBillingDetail.MeterBillingDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Service.MeterBillingLineDetailInfo)(Me.Account)
            End Get
        End Property

#End Region

        Protected Overrides Sub RefreshCharge()
            ' An invalid detail leaves ChargeExclusive at its previous value. For example,
            ' ActualCharge 100 with a buy rate of 1.5 gives ChargeExclusive 150.
            If Me.MeterBillingDetails.IsValid Then
                'update charge in base trans currency
                Me.ChargeExclusive = Me.MeterBillingDetails.ActualCharge * Me.CustomerDetails.Group.Currency.BuyRate
            End If
        End Sub


#End Region

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            Select Case propertyName

                ' Location and unit of measure are locked for meter billing lines. Every other
                ' property falls through to the base class rules.
                Case MyBase._LocationProperty.Name, MyBase._UnitOfMeasureProperty.Name

                    Return False

                Case Else

                    Return MyBase.CanWriteProperty(propertyName)

            End Select

        End Function

#End Region

#Region "Validation Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            MyBase.ValidationRules.AddRule(Of SBSalesOrderLine)(AddressOf ValidateServiceItem, Me._Account2Property)
            ' Both rules are bound to Account. UpdateMeterBillingRelatedProperties has priority 1,
            ' so under CSLA ordering it runs before this priority 2 validation.
            MyBase.ValidationRules.AddRule(Of SBSalesOrderLine)(AddressOf ValidateMeterBilling, Me._AccountProperty, 2)
            MyBase.ValidationRules.AddRule(Of SBSalesOrderLine)(AddressOf UpdateMeterBillingRelatedProperties, Me._AccountProperty, 1)
        End Sub

#End Region

#Region "Constructors"

        Protected Sub New()
        End Sub

#End Region

#Region "Data Access"

        Protected Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SBSalesOrderLine
            ' The SB line type is passed to the shared base fetch so it loads this row as a meter
            ' billing line.
            Return DataPortal.FetchChild(Of SBSalesOrderLine)(edr, Core.Enumerations.SalesLineType.SB, currencyDetails)
        End Function

        Protected Friend Overloads Shared Function NewObject() As SBSalesOrderLine
            Return DataPortal.CreateChild(Of SBSalesOrderLine)()
        End Function

        Protected Friend Overloads Shared Function NewObject(ByVal source As ISalesTransactionLine) As SBSalesOrderLine
            Return DataPortal.CreateChild(Of SBSalesOrderLine)(source)
        End Function

#Region "DataPortal methods"

        Private Overloads Sub Child_Create()
            MyBase.LoadProperty(Of Vision.Platform.Core.Enumerations.SalesLineType)(_AccountTypeProperty, Core.Enumerations.SalesLineType.SB)
            ' New lines default to a quantity of 1, set before the base create runs.
            MyBase.LoadProperty(Of Decimal)(_QuantityOrderProperty, 1)
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)
            MyBase.LoadProperty(Of SalesLineType)(_AccountTypeProperty, SalesLineType.SB)
            ' The quantity is forced to 1 even when copying, so the source line's quantity is not
            ' carried over.
            MyBase.LoadProperty(Of Decimal)(_QuantityOrderProperty, 1)
            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)
            Me.OnFetch(edr, AccountType, currencyDetails)
            ' This must follow OnFetch, which loads Account, because MeterBillingDetails is keyed
            ' on Account. LoadProperty stores the service item id without running the Account2
            ' rules.
            MyBase.LoadProperty(Of Integer)(_Account2Property, MeterBillingDetails.ServiceItem.Id)
        End Sub

        Private Overloads Sub Child_Insert(ByVal parent As SalesOrder)
            ' Insert and update share one persistence path, and the parent order is passed through
            ' to it.
            Me.OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As SalesOrder)
            Me.OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As SalesOrder)
            Me.OnDeleteSelf(parent)
        End Sub

#End Region

#End Region

    End Class

End Namespace
