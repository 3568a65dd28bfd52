' Narrows the reporting contract to one transaction, named by its id together with its transaction
' type.
Option Strict On
Option Explicit On




Namespace Reporting

    Public Interface ITransactionReporting
        Inherits IReportingBusinessBase

#Region "  Properties  "

        Property TransactionId() As Integer
        Property TransactionType() As Core.Enumerations.TransactionType

#End Region

    End Interface

End Namespace
