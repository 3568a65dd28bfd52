' Service journal header settings: the offset method, which fields of the previous line carry into
' the next, and whether the reference increments.
Option Explicit On
Option Strict On

Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service.Transaction

    Public Interface IServiceJournalTransaction
        Inherits ITransaction

#Region "  Properties  "

        Property OffsetMethod() As Core.Enumerations.OffsetMethod
        Property CopyPreviousLinesDescription() As Boolean
        Property CopyPreviousLinesReference() As Boolean
        Property IncrementReference() As Boolean
        Property CopyPreviousLinesDate() As Boolean

#End Region

    End Interface

End Namespace
