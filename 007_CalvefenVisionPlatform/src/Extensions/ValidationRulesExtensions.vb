Imports System.Runtime.CompilerServices
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking

Namespace Extensions
    Public Module ValidationRulesExtensions

        ''' <summary>
        ''' Sets up the tracking rules for a tracking business object
        ''' </summary>
        ''' <typeparam name="T">The type for the transaction object</typeparam>
        ''' <param name="source">The validation rules collection</param>
        ''' <param name="accountProperty">The account property info</param>
        ''' <param name="locationProperty">The location property info</param>
        ''' <param name="quantityProperty">The quantity property info</param>
        ''' <param name="trackingProperty">The tracking property info, to break the localised refence to NewChild</param>
        <Extension()> _
        Public Sub AddTrackingRules(Of T As ITrackingTransactionLine)( _
                                            source As Csla.Validation.ValidationRules, _
                                            accountProperty As Csla.Core.IPropertyInfo, _
                                            locationProperty As Csla.Core.IPropertyInfo, _
                                            quantityProperty As Csla.Core.IPropertyInfo, _
                                            trackingProperty As Csla.PropertyInfo(Of TransactionLineTracking))

            ' The last argument is the rule priority, and CSLA runs lower numbers first for a
            ' property. So the licence check runs before the account's tracking refresh, and
            ' quantity runs its rules in the order update, valid quantity, duplicates, details.
            ' Changing a number changes that order.
            source.AddRule(Of T)(AddressOf TrackingRules.HasValidLicense, accountProperty, 3)

            ' Make sure we have the latest tracking details when account is changed

            source.AddRule(Of T)(AddressOf TrackingRules.UpdateTrackingDetails, accountProperty, 4)

            ' Update tracking details when location is changed

            source.AddRule(Of T)(AddressOf TrackingRules.UpdateTrackingDetails, locationProperty, 3)

            ' Is tracking > Check for a tracking detail when quantity > 0

            source.AddRule(Of T)(AddressOf TrackingRules.UpdateQuantity, quantityProperty, 4)

            ' Is tracking > Check for a valid quantity 

            source.AddRule(Of T)(AddressOf TrackingRules.ValidQuantity, quantityProperty, 5)

            ' Is tracking > Duplicate entries not allowed

            source.AddRule(Of T)(AddressOf TrackingRules.CheckForDuplicates, quantityProperty, 6)

            ' Is tracking > value and location/location zone details are valid

            source.AddRule(Of T)(AddressOf TrackingRules.ValidTrackingDetails, quantityProperty, 7)

        End Sub

    End Module
End Namespace
