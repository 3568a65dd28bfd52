' Flag tests for four platform enumerations. Each Contains is True only when every bit set in
' value is also set in source. For example, source 3 with value 1 gives 3 And 1 = 1, which is
' True, while value 4 gives 0, which is False. A value of zero always gives True.
Imports System.Runtime.CompilerServices
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Extensions
    Public Module EnumExtensions

        <Extension()>
        Public Function Contains(source As InventoryPostByMethod, ByVal value As InventoryPostByMethod) As Boolean

            Return (source And value) = value

        End Function

        <Extension()>
        Public Function Contains(source As JobPostByMethod, value As JobPostByMethod) As Boolean

            Return (source And value) = value

        End Function

        <Extension()>
        Public Function Contains(source As BankAccountType, value As BankAccountType) As Boolean

            Return (source And value) = value

        End Function

        <Extension()> _
        Public Function Contains(source As LabourRateFilterType, value As LabourRateFilterType) As Boolean

            Return (source And value) = value

        End Function

    End Module

End Namespace
