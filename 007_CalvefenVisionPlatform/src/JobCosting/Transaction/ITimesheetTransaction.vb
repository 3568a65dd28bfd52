' Describes a timesheet header: reference, start and end dates, notes, and flags that say which
' fields of the previous line carry into a new one. It joins the core transaction and document
' contracts, lists which transaction types may act as source documents, and adds sources from
' finder results.
Option Explicit On
Option Strict On

Imports Calvefen.Vision.Platform.Core.Transaction

Namespace JobCosting.Transaction

    Public Interface ITimesheetTransaction
        Inherits Core.Transaction.ITransaction, Core.Transaction.ITransactionDocument

#Region "  Properties  "

        Property Reference As String
        Property DefaultReference As String
        Property StartDate As Date
        Property EndDate As Date
        Property Notes As String
        Property CopyPreviousLinesAccount As Boolean
        Property CopyPreviousLinesReference As Boolean
        Property CopyPreviousLinesTechnician As Boolean
        Property CopyPreviousLinesDate As Boolean

        ReadOnly Property HasSourceDocument As Boolean
        ReadOnly Property AllowedSourceTransactionTypes As List(Of Core.Enumerations.TransactionType)

        Sub AddSouceDocument(documents As List(Of Core.Transaction.TransactionFinderInfo))

        ''' <summary>
        ''' Kept for existing callers; the attribute raises a compile warning that points to
        ''' CopyPreviousLinesAccount.
        ''' </summary>
        <Obsolete("Use CopyPreviousLinesAccount Instead")> Property CopyPreviousLinesJob As Boolean
        <Obsolete("No Longer Used")> Property DataEntryMode As Core.Enumerations.TimeSheetEntryMode

#End Region

    End Interface

End Namespace
