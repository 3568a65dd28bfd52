' Gives a minimal read-only view of a transaction document: its account id, its id and reference,
' and two TransactionType values, one for the document itself and one for its source.
#Region " Imports "

Imports Calvefen.Vision.Platform.Core.Enumerations

#End Region

Namespace Core.Transaction

#Region " Interface "

	Public Interface ITransactionDocument

#Region " Properties "

		ReadOnly Property AccountId() As Integer
        ReadOnly Property SourceTransactionType As TransactionType
        ReadOnly Property TransactionType As TransactionType
        ReadOnly Property TransactionId As Integer
        ReadOnly Property TransactionReference As String

#End Region

	End Interface

#End Region

End Namespace
