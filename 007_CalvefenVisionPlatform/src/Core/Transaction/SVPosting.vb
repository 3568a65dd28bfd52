' Builds fixed posting lines for service requests and meter billing that meet the
' IPostSVTransactionLine contract. Shared factory methods are the only way to create an instance.
' The five cost factories all go through NewCost, which fills one shared set of fields and marks
' the line as a cost. NewRequestIncome and NewMeterIncome fill an income line directly. Each
' factory applies the same sign rule, so the stored Debit and Credit are never negative, and any
' field a factory does not set keeps its type default of 0, False or Nothing.
Imports System.Linq
Imports System.Collections.Generic

Namespace Core.Transaction
    ''' <summary>
    ''' Marked serializable so a posting can be passed between processes; the Offsets sequence is
    ''' stored as given, so it is part of what gets serialized.
    ''' </summary>
    <Serializable()> _
    Public Class SVPosting
        Implements IPostSVTransactionLine

        ''' <summary>
        ''' Set only by the cost factories and NewRequestIncome; a meter income line leaves it 0 and
        ''' fills MeterBillingLine instead.
        ''' </summary>
        Public ReadOnly Property ServiceRequest As Integer Implements IPostSVTransactionLine.ServiceRequest
        Public ReadOnly Property MeterBillingLine As Integer Implements IPostSVTransactionLine.MeterBillingLine
        ''' <summary>
        ''' Credit and Debit are never both filled from one argument, and neither is ever negative
        ''' once a factory has run.
        ''' </summary>
        Public ReadOnly Property Credit As Decimal Implements IPostSVTransactionLine.Credit
        Public ReadOnly Property Debit As Decimal Implements IPostSVTransactionLine.Debit
        Public ReadOnly Property Description As String Implements IPostSVTransactionLine.Description
        ''' <summary>
        ''' Only the cost path through NewCost sets this; income lines leave it 0.
        ''' </summary>
        Public ReadOnly Property EstimatedCharge As Decimal Implements IPostSVTransactionLine.EstimatedCharge
        Public ReadOnly Property Reference As String Implements IPostSVTransactionLine.Reference
        Public ReadOnly Property TransactionDate As Date Implements IPostSVTransactionLine.TransactionDate
        Public ReadOnly Property ExternalReference As String Implements IPostSVTransactionLine.ExternalReference
        Public ReadOnly Property TransactionType As Enumerations.TransactionType Implements IPostSVTransactionLine.TransactionType
        Public ReadOnly Property SourceId As Integer Implements IPostSVTransactionLine.SourceId
        Public ReadOnly Property ParentSourceId As Integer Implements IPostSVTransactionLine.ParentSourceId
        ''' <summary>
        ''' The factories assign this through _parentSourceTransactionType; Visual Basic names are
        ''' case-insensitive, so that is this property's backing field.
        ''' </summary>
        Public ReadOnly Property ParentSourceTransactionType As Enumerations.TransactionType Implements IPostSVTransactionLine.ParentSourceTransactionType


        ''' <summary>
        ''' Account for account item or bank transfer
        ''' otherwise product
        ''' </summary>
        Public ReadOnly Property Account As Integer Implements IPostSVTransactionLine.Account
        ''' <summary>
        ''' Set by NewSupplierCost and NewProductCost; 0 on every other line, because Nothing passed
        ''' for an Integer becomes 0.
        ''' </summary>
        Public ReadOnly Property Product As Integer Implements IPostSVTransactionLine.Product
        Public ReadOnly Property Quantity As Decimal Implements IPostSVTransactionLine.Quantity
        ''' <summary>
        ''' Only NewStaffCost fills Staff, LabourType and LabourRate; other lines leave all three 0.
        ''' </summary>
        Public ReadOnly Property Staff As Integer Implements IPostSVTransactionLine.Staff

        Public ReadOnly Property Supplier As Integer Implements IPostSVTransactionLine.Supplier
        ''' <summary>
        ''' Filled only by the two income factories, together with ActualCost.
        ''' </summary>
        Public ReadOnly Property Customer As Integer Implements IPostSVTransactionLine.Customer
        Public ReadOnly Property ActualCost As Decimal Implements IPostSVTransactionLine.ActualCost
        ''' <summary>
        ''' False for every line built through NewCost and True for both income factories, so it
        ''' tells the two kinds of line apart.
        ''' </summary>
        Public ReadOnly Property IncomePosting As Boolean Implements IPostSVTransactionLine.IncomePosting
        Public ReadOnly Property LabourRate As Integer Implements IPostSVTransactionLine.LabourRate
        Public ReadOnly Property LabourType As Integer Implements IPostSVTransactionLine.LabourType
        ''' <summary>
        ''' Stays Nothing except on lines from NewRequestIncome; meter income and all cost lines
        ''' carry no offsets.
        ''' </summary>
        Public ReadOnly Property Offsets As IEnumerable(Of IServiceRequestOffset) Implements IPostSVTransactionLine.Offsets

        ''' <summary>
        ''' Private, so callers must use the shared factories and cannot build a posting with an
        ''' arbitrary mix of fields.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Supplier cost to SR, using reference - will update direct cost and actual cost for product, staff and supplier
        ''' </summary>
        Public Shared Function NewSupplierCost(serviceRequest As Integer, supplier As Integer, product As Integer, sourceId As Integer, quantity As Decimal, debit As Decimal, credit As Decimal, estimatedCharge As Decimal, description As String, reference As String, externalReference As String, transactionDate As Date, transactionType As Enumerations.TransactionType, parentSourceId As Integer, parentSourceTransactionType As Enumerations.TransactionType) As SVPosting
            ' Fills both the supplier and the product slot; staff, account and the labour values
            ' pass as Nothing and become 0.
            Return NewCost(serviceRequest, sourceId, parentSourceId, parentSourceTransactionType, quantity, debit, credit, estimatedCharge, description, reference, externalReference, transactionDate, transactionType, supplier, product, Nothing, Nothing, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Product cost to SR, using reference - will update direct cost and actual cost for product
        ''' </summary>
        Public Shared Function NewProductCost(serviceRequest As Integer, product As Integer, sourceId As Integer, quantity As Decimal, debit As Decimal, credit As Decimal, estimatedCharge As Decimal, description As String, reference As String, externalReference As String, transactionDate As Date, transactionType As Enumerations.TransactionType, project As Integer, parentSourceId As Integer, parentSourceTransactionType As Enumerations.TransactionType) As SVPosting
            ' The project argument is not forwarded, so it is not stored on the posting.
            Return NewCost(serviceRequest, sourceId, parentSourceId, parentSourceTransactionType, quantity, debit, credit, estimatedCharge, description, reference, externalReference, transactionDate, transactionType, Nothing, product, Nothing, Nothing, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Staff cost to SR, staff cost can include on-costs - will update direct cost and actual cost for staff
        ''' </summary>
        Public Shared Function NewStaffCost(serviceRequest As Integer, staff As Integer, sourceId As Integer, quantity As Decimal, debit As Decimal, credit As Decimal, estimatedCharge As Decimal, description As String, reference As String, externalReference As String, transactionDate As Date, transactionType As Enumerations.TransactionType, labourType As Integer, labourRate As Integer, parentSourceId As Integer, parentSourceTransactionType As Enumerations.TransactionType) As SVPosting
            ' The only factory that passes labour type and rate through to NewCost.
            Return NewCost(serviceRequest, sourceId, parentSourceId, parentSourceTransactionType, quantity, debit, credit, estimatedCharge, description, reference, externalReference, transactionDate, transactionType, Nothing, Nothing, staff, Nothing, labourType, labourRate)
        End Function

        ''' <summary>
        ''' Other cost to SR - these are costs not for products or staff - will update direct cost and actual cost for account
        ''' </summary>
        Public Shared Function NewAccountCost(serviceRequest As Integer, account As Integer, sourceId As Integer, quantity As Decimal, debit As Decimal, credit As Decimal, estimatedCharge As Decimal, description As String, reference As String, externalReference As String, transactionDate As Date, transactionType As Enumerations.TransactionType, parentSourceId As Integer, parentSourceTransactionType As Enumerations.TransactionType) As SVPosting
            ' Puts the account in the Account slot and leaves supplier, product and staff at 0.
            Return NewCost(serviceRequest, sourceId, parentSourceId, parentSourceTransactionType, quantity, debit, credit, estimatedCharge, description, reference, externalReference, transactionDate, transactionType, Nothing, Nothing, Nothing, account, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Bank transfer cost to SR, e.g. use of petty cash - will update direct cost and actual cost on account
        ''' </summary>
        Public Shared Function NewBankCost(serviceRequest As Integer, account As Integer, sourceId As Integer, quantity As Decimal, debit As Decimal, credit As Decimal, estimatedCharge As Decimal, description As String, reference As String, externalReference As String, transactionDate As Date, transactionType As Enumerations.TransactionType, parentSourceId As Integer, parentSourceTransactionType As Enumerations.TransactionType) As SVPosting
            ' Passes exactly the same arguments to NewCost as NewAccountCost does, so the two
            ' lines differ only by the values the caller supplies, such as transactionType.
            Return NewCost(serviceRequest, sourceId, parentSourceId, parentSourceTransactionType, quantity, debit, credit, estimatedCharge, description, reference, externalReference, transactionDate, transactionType, Nothing, Nothing, Nothing, account, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Only Supplier, staff, product or account will be populated not a combination
        ''' </summary>
        Private Shared Function NewCost(serviceRequest As Integer, sourceId As Integer, parentSourceId As Integer, parentSourceTransactionType As Enumerations.TransactionType, quantity As Decimal, debit As Decimal, credit As Decimal, estimatedCharge As Decimal, description As String, reference As String, externalReference As String, transactionDate As Date, transactionType As Enumerations.TransactionType, supplier As Integer, product As Integer, staff As Integer, account As Integer, labourType As Integer, labourRate As Integer) As SVPosting
            ' Common builder for every cost line; the parameter order differs from the public
            ' factories, with the four classifying ids and labour values last.
            Dim newPosting As New SVPosting
            ' Set explicitly even though it equals the default, so the cost/income split is
            ' visible here.
            newPosting._IncomePosting = False
            newPosting._SourceId = sourceId
            newPosting._ParentSourceId = parentSourceId
            newPosting._parentSourceTransactionType = parentSourceTransactionType
            newPosting._ServiceRequest = serviceRequest
            newPosting._Description = description
            newPosting._Reference = reference
            newPosting._Quantity = quantity
            newPosting._ExternalReference = externalReference
            newPosting._TransactionDate = transactionDate
            newPosting._TransactionType = transactionType
            newPosting._Account = account
            newPosting._Supplier = supplier
            newPosting._Product = product
            newPosting._Staff = staff
            newPosting._LabourRate = labourRate
            newPosting._LabourType = labourType
            newPosting._EstimatedCharge = estimatedCharge

            ' Each side is assigned rather than added to. A debit of -30 with a credit of 0 gives
            ' Credit 30 and Debit 0, and a zero argument leaves its side at 0. The credit check
            ' runs second, so if both arguments land on the same side, the credit argument's value
            ' is kept: a debit of 50 with a credit of -20 gives Debit 20.
            If debit < 0 Then
                newPosting._Credit = Math.Abs(debit)
            ElseIf debit <> 0 Then
                newPosting._Debit = debit
            End If
            ' Mirror of the debit check: a negative credit is stored as a positive debit.
            If credit < 0 Then
                newPosting._Debit = Math.Abs(credit)
            ElseIf credit <> 0 Then
                newPosting._Credit = credit
            End If
            Return newPosting
        End Function

        ''' <summary>
        ''' Revenue to SR from sales - no staff costs, product cost, direct cost, actual cost, actual charge and BillingInvoice should be updated
        ''' </summary>
        Public Shared Function NewRequestIncome(serviceRequest As Integer, customer As Integer, sourceId As Integer, debit As Decimal, credit As Decimal, actualCost As Decimal, description As String, reference As String, externalReference As String, transactionDate As Date, transactionType As Enumerations.TransactionType, parentSourceId As Integer, parentSourceTransactionType As Enumerations.TransactionType, offsets As IEnumerable(Of IServiceRequestOffset)) As SVPosting
            ' Builds the income line for a service request; unlike NewCost it sets no quantity,
            ' estimated charge, product, staff or account.
            Dim newPosting As New SVPosting
            newPosting._IncomePosting = True
            newPosting._SourceId = sourceId
            newPosting._ParentSourceId = parentSourceId
            newPosting._parentSourceTransactionType = parentSourceTransactionType
            newPosting._ServiceRequest = serviceRequest
            newPosting._Description = description
            newPosting._Reference = reference
            newPosting._ExternalReference = externalReference
            newPosting._TransactionDate = transactionDate
            newPosting._TransactionType = transactionType
            newPosting._ActualCost = actualCost
            newPosting._Customer = customer
            ' The sequence is kept by reference and is neither enumerated nor copied here, so
            ' later changes to it are still seen through Offsets.
            newPosting._Offsets = offsets

            If debit < 0 Then
                newPosting._Credit = Math.Abs(debit)
            ElseIf debit <> 0 Then
                newPosting._Debit = debit
            End If
            If credit < 0 Then
                newPosting._Debit = Math.Abs(credit)
            ElseIf credit <> 0 Then
                newPosting._Credit = credit
            End If
            Return newPosting
        End Function


        ''' <summary>
        ''' Income for a meter billing line rather than a service request; it otherwise matches
        ''' NewRequestIncome but carries no offsets.
        ''' </summary>
        Public Shared Function NewMeterIncome(meterBillingLine As Integer, customer As Integer, sourceId As Integer, debit As Decimal, credit As Decimal, actualCost As Decimal, description As String, reference As String, externalReference As String, transactionDate As Date, transactionType As Enumerations.TransactionType, parentSourceId As Integer, parentSourceTransactionType As Enumerations.TransactionType) As SVPosting
            Dim newPosting As New SVPosting
            newPosting._IncomePosting = True
            newPosting._SourceId = sourceId
            newPosting._ParentSourceId = parentSourceId
            newPosting._parentSourceTransactionType = parentSourceTransactionType
            ' ServiceRequest is left 0 on this line; MeterBillingLine is the only link it has to
            ' its source record.
            newPosting._MeterBillingLine = meterBillingLine
            newPosting._Description = description
            newPosting._Reference = reference
            newPosting._ExternalReference = externalReference
            newPosting._TransactionDate = transactionDate
            newPosting._TransactionType = transactionType
            newPosting._ActualCost = actualCost
            newPosting._Customer = customer

            ' Same sign rule as the other factories, with the same result when both arguments fall
            ' on one side.
            If debit < 0 Then
                newPosting._Credit = Math.Abs(debit)
            ElseIf debit <> 0 Then
                newPosting._Debit = debit
            End If
            If credit < 0 Then
                newPosting._Debit = Math.Abs(credit)
            ElseIf credit <> 0 Then
                newPosting._Credit = credit
            End If
            Return newPosting
        End Function
    End Class
End Namespace
