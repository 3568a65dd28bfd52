' A service-billing delivery line that takes its charge from meter billing data instead of its own
' pricing. Two cached lookups drive it: MeterBillingDetails is keyed by Account and
' ServiceItemDetails by Account2. When a line is fetched, Account2 is filled from the meter
' billing record's service item. RefreshCharge converts the meter billing actual charge with the
' customer group's currency buy rate. Validation on Account updates related properties before it
' validates the meter billing. Location and unit of measure are locked for this line type.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common

Namespace Debtors.Transaction

    <Serializable()>
    Public NotInheritable Class SBSalesDeliveryLine
        Inherits SalesDeliveryLine
        Implements IMeterBillingDetail

#Region " Overrides "

#Region " Properties "

        ''' <summary>
        ''' Service Item Details (Source for Meter Billing)
        ''' </summary>
        Public ReadOnly Property ServiceItemDetails As ServiceItemDetailInfo
            Get
                ' Read through the shared detail cache on every access, keyed by Account2, so the
                ' result follows whatever Account2 currently holds.
                Return (DetailInfoCache.GetCache.GetObject(Of ServiceItemDetailInfo)(Account2))
            End Get
        End Property

        Public ReadOnly Property MeterBillingDetails As MeterBillingLineDetailInfo Implements IMeterBillingDetail.MeterBillingDetails
            Get

                ' Keyed by Account rather than Account2, so changing the line's account switches
                ' the meter billing record that pricing and validation use.
                Return (DetailInfoCache.GetCache.GetObject(Of MeterBillingLineDetailInfo)(Account))

            End Get
        End Property

#End Region

        Protected Overrides Sub RefreshCharge()

            With MeterBillingDetails

                ' When the meter billing record is not valid, ChargeExclusive is left unchanged
                ' rather than reset.
                If .IsValid Then

                    ' The charge is multiplied by the buy rate of the customer's group currency,
                    ' so an actual charge of 100 at a buy rate of 0.5 gives 50.
                    ChargeExclusive = (.ActualCharge * CustomerDetails.Group.Currency.BuyRate)

                End If
            End With

        End Sub

#Region " Object Permissions "

        ''' <summary>
        ''' UI Element access control capture
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            Select Case propertyName

                ' These two properties are refused for every caller, whatever the base class would
                ' allow.
                Case _LocationProperty.Name, _UnitOfMeasureProperty.Name

                    Return False

                Case Else

                    Return (MyBase.CanWriteProperty(propertyName))

            End Select

        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            ' The base rules are registered first, so this type only adds to them.
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of SBSalesDeliveryLine)(AddressOf ValidateServiceItem, _Account2Property)

            ' CSLA runs lower priority numbers first, so UpdateMeterBillingRelatedProperties
            ' (priority 1) refreshes dependent values before ValidateMeterBilling (priority 2)
            ' checks them.
            ValidationRules.AddRule(Of SBSalesDeliveryLine)(AddressOf ValidateMeterBilling, _AccountProperty, priority:=2)
            ValidationRules.AddRule(Of SBSalesDeliveryLine)(AddressOf UpdateMeterBillingRelatedProperties, _AccountProperty, priority:=1)

        End Sub

#End Region

#End Region

#Region " Factory Methods "

        Protected Sub New()
            'none
        End Sub

        ''' <summary>
        ''' Shadows hides the base factory. The SB line type is passed through to Child_Fetch along
        ''' with the reader and currency details.
        ''' </summary>
        Protected Friend Shared Shadows Function GetObject(ByVal edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As SBSalesDeliveryLine

            Return (DataPortal.FetchChild(Of SBSalesDeliveryLine)(edr, SalesLineType.SB, currencyDetails))

        End Function

        Protected Friend Shared Shadows Function NewObject() As SBSalesDeliveryLine '' Create instance of this item

            Return (DataPortal.CreateChild(Of SBSalesDeliveryLine)())

        End Function

        Protected Friend Shared Shadows Function NewObject(ByVal source As ISalesTransactionLine) As SBSalesDeliveryLine

            Return (DataPortal.CreateChild(Of SBSalesDeliveryLine)(source))

        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Create()

            ' The account type is set to SB before base creation runs, so base logic already sees
            ' a service-billing line.
            LoadProperty(_AccountTypeProperty, SalesLineType.SB)

            MyBase.Child_Create()

        End Sub

        Private Sub Child_Create(ByVal source As ISalesTransactionLine)

            LoadProperty(_AccountTypeProperty, SalesLineType.SB)

            ' A line copied from a source starts with a delivered and ordered quantity of 1. Both
            ' are loaded before the base copy runs.
            LoadProperty(_QuantityDeliverProperty, 1D)
            LoadProperty(_QuantityOrderProperty, 1D)

            MyBase.Child_Create(source)

        End Sub

        Private Shadows Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)

            OnFetch(edr, AccountType, currencyDetails)

            ' This must follow OnFetch, because MeterBillingDetails is keyed by Account, which
            ' OnFetch loads. Account2 is then derived from that record, not read from the row.
            LoadProperty(_Account2Property, MeterBillingDetails.ServiceItem.Id)

        End Sub

        Private Shadows Sub Child_Insert(ByVal parent As SalesDelivery, ByVal isPosted As Boolean)
            ' Insert and update share a single save path.
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Shadows Sub Child_Update(ByVal parent As SalesDelivery, ByVal isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Shadows Sub Child_DeleteSelf(ByVal parent As SalesDelivery, ByVal isPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

#End Region

    End Class
End Namespace
