Namespace Creditors.Transaction

    ''' <summary>
    ''' Grants access to the SetLandedCost method so that the landed cost can be set when
    ''' copying a purchase order to purchase invoices and similar transactions.
    ''' </summary>
    Friend Interface ILandedCost

        ''' <summary>
        ''' The interface is Friend, so code outside this assembly cannot reach SetLandedCost.
        ''' </summary>
        Sub SetLandedCost(ByVal value As Decimal)

    End Interface

End Namespace
