' Exposes two read-only flags: whether the object is processed, and whether it can be processed.
Namespace Core.Transaction

    Public Interface IProcessable

#Region " Properties "

        ReadOnly Property IsProcessed() As Boolean
        ReadOnly Property IsProcessable() As Boolean

#End Region

    End Interface

End Namespace
