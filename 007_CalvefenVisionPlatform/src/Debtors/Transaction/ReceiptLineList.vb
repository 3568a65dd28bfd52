' Holds the lines of a Receipt and controls how they are added and removed. New lines are either
' created blank through data binding or built from an active PayProcessDefault row. That row is
' picked by a given payment type or by any type below Deposit, and the line gets the receipt's
' currency details and a quick-receipt flag, then has its rules checked once it is in the list.
' Removing one line or clearing the whole list sends every line through CanDeleteLine, so
' plugin-processed lines, deposits and gift-card lines without a positive amount stay put.
Imports System.ComponentModel
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core.Interfaces
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Validation
Imports System.Reflection
Imports Calvefen.Vision.Platform.Resources
Imports Calvefen.Vision.Platform.Core.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.DataAnnotations
Imports Calvefen.Vision.Platform.DirectiveRules
Namespace Debtors.Transaction
<Serializable()> _
Public Class ReceiptLineList
    Inherits CalvefenBusinessListBase(Of ReceiptLineList, ReceiptLine)

#Region " Parent "

    ''' <summary>
    ''' Casts the CSLA parent: this yields Nothing before the list is attached and throws if the
    ''' parent is not a Receipt.
    ''' </summary>
    Public ReadOnly Property RootParent As Receipt
        Get
            Return CType(MyBase.Parent, Receipt)
        End Get
    End Property

#End Region

#Region " Validation Rules "

#End Region

#Region " Authorization Rules "


#End Region

#Region " Methods "

#Region " Add "

    ''' <summary>
    ''' Called on the data-binding AddNew path; the line comes from the parameterless
    ''' ReceiptLine.GetObject and is added before it is returned, so a grid can edit it in place.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object

        Dim line As ReceiptLine = ReceiptLine.GetObject()
        Me.Add(line)
        Return line

    End Function

#End Region


#Region " Commands "

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Clearing keeps protected lines, so the list may still hold lines afterwards; the base
    ''' ClearItems is not called.
    ''' </summary>
    Protected Overrides Sub ClearItems()

        'disable the indexchanged notification 
        Dim saveRaiseListChangedEvents As Boolean = Me.RaiseListChangedEvents
        Try
            ' Events are off so the removals raise no notification one by one; the Finally
            ' restores whatever setting was in force, even if a removal throws.
            Me.RaiseListChangedEvents = False

            'delete all child objects
            For index As Integer = Me.Count - 1 To 0 Step -1

                ' The loop runs from the end so removals don't shift indexes still to be visited;
                ' RemoveAt goes through the overridden RemoveItem, which checks CanDeleteLine
                ' again.
                If CanDeleteLine(Me(index)) Then
                    Me.RemoveAt(index)
                End If

            Next index
        Finally
            Me.RaiseListChangedEvents = saveRaiseListChangedEvents
        End Try

    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)

        ' A refused removal is silent: nothing is thrown and the line stays at its index.
        If CanDeleteLine(Me(index)) Then
            MyBase.RemoveItem(index)
        End If

    End Sub

#End Region


#End Region

#Region "AddNew"

    ''' <summary>
    ''' Adds a new receipt line to the receipt with default currency.
    ''' </summary>
    ''' <returns>ReceiptLine.</returns>
    Public Function AddNew(ByVal receiptType As Core.Enumerations.PayProcessDefaultAccountType, ByVal amount As Decimal) As ReceiptLine

        ' Picks the active default for the given payment type with the lowest SortOrder, with
        ' Description breaking ties; the last argument is True only when the receipt's source
        ' transaction type is QuickReceipt.
        Dim line As ReceiptLine = ReceiptLine.GetObject(ScalarCommand.Execute(Of Integer)(String.Format("SELECT TOP 1 {0} " & vbNewLine & " FROM {1} " & vbNewLine & " WHERE {2} = @PaymentTypeId " & vbNewLine & " AND {3} = @TrueValue " & vbNewLine & " ORDER BY {4} ASC, {5} ASC", _
                                                                                   "PayProcessDefaultId",
                                                                                   "[dr].[PayProcessDefault]",
                                                                                   "PaymentType",
                                                                                   "IsActive",
                                                                                   "SortOrder",
                                                                                   "Description"),
                                                                                   New Dictionary(Of String, Object) From {{"@PaymentTypeId", receiptType}, {"@TrueValue", True}}), amount, RootParent.CurrencyDetails, RootParent.SourceTransactionType = TransactionType.QuickReceipt)
        Me.Add(line)
        ' Rules are checked after Add, so the line is already in the list when they run.
        line.CheckRules(ValidationRuleState.OnFetch)
        Return line

    End Function

    ''' <summary>
    ''' Adds one line with the whole amount, for the first active default by SortOrder whose
    ''' PaymentType is below Deposit. When no row matches, nothing is added.
    ''' </summary>
    Friend Overloads Sub Add(ByVal amount As Decimal)

        Using cnx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cnx.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT TOP 1 {0} " & vbNewLine & "                              FROM {1} " & vbNewLine & "                              WHERE {2} = @TrueValue " & vbNewLine & "                              AND  {3} < @OtherValue " & vbNewLine & "                              ORDER BY {4} ASC",
                                                "PayProcessDefaultId",
                                                "[dr].[PayProcessDefault]",
                                                "IsActive",
                                                "PaymentType",
                                                "SortOrder")
                cmd.Parameters.AddWithValue("@TrueValue", True)
                ' Only PaymentType values below Deposit's numeric value qualify, so Deposit and
                ' any type numbered above it are excluded.
                cmd.Parameters.AddWithValue("@OtherValue", Convert.ToInt32(PayProcessDefaultAccountType.Deposit))
                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())

                    ' TOP 1 means the loop body runs at most once.
                    Do While edr.Read()
                        Dim line As ReceiptLine = ReceiptLine.GetObject(edr.GetInteger("PayProcessDefaultId"), amount, RootParent.CurrencyDetails, RootParent.SourceTransactionType = TransactionType.QuickReceipt)
                        Add(line)
                        line.CheckRules(ValidationRuleState.OnFetch)
                    Loop

                End Using

            End Using
        End Using

    End Sub

#End Region

#Region " CanDeleteItem "

    Private Sub New()
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function NewList() As ReceiptLineList

        ' FetchChild with an empty Child_Fetch gives an empty list; the private constructor forces
        ' callers through this factory.
        Return DataPortal.FetchChild(Of ReceiptLineList)()

    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch()

    End Sub
#End Region

    ''' <summary>
    ''' Checks run in order: Nothing and plugin-processed lines are refused first; a gift card with
    ''' Amount 0 or -5 is kept while one with 10 can go; a deposit is kept at any amount.
    ''' </summary>
    Public Function CanDeleteLine(ByVal line As ReceiptLine) As Boolean

        If line Is Nothing Then
            Return False
        ElseIf line.PluginProcessed Then
            'The import module (Oracle Plugin - eg. Payflow) is handling the processing.
            Return False
        ElseIf line.ReceiptType = PayProcessDefaultAccountType.GiftCard AndAlso line.Amount <= 0D Then
            Return False
        ElseIf line.ReceiptType = PayProcessDefaultAccountType.Deposit Then
            Return False
        Else
            Return True
        End If

    End Function

End Class
End Namespace
