' Lets a service journal's line list reach its owning journal transaction.
Option Explicit On
Option Strict On

Imports Calvefen.Vision.Platform.Core

Namespace Service.Transaction

    Public Interface IServiceJournalTransactionLineList

#Region "  Properties  "

        ReadOnly Property RootParent() As IServiceJournalTransaction

#End Region

    End Interface

End Namespace
