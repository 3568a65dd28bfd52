' Enumerable set of expression values, also looked up by string code.
Imports System.Collections.Generic

Namespace ExpressionSet

    Public Interface IExpressionSet(Of T As IExpressionValue)
        Inherits IEnumerable(Of T)

        Function GetItem(ByVal code As String) As T

    End Interface

End Namespace
