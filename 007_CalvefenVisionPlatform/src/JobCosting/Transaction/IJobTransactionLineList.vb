' Unlike the sales line list, this one inherits IEnumerable so its lines can be iterated; AddNew
' creates a line by JobLineType.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace JobCosting.Transaction

    Public Interface IJobTransactionLineList
        Inherits IEnumerable
        ReadOnly Property RootParent() As IJobTransaction
        Function AddNew(ByVal type As JobLineType, Optional runLineValidationRules As Boolean = True) As IJobTransactionLine
    End Interface

End Namespace
