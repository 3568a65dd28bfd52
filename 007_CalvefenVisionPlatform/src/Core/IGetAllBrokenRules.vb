' Collects validation problems: all broken rules as a list, a probe by severity, BrokenRuleInfo
' results, and a walk over children.
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Validation

Namespace Core
  Public Interface IGetAllBrokenRules

    Function GetAllBrokenRules() As System.Collections.Generic.List(Of BrokenRule)
    ''' <summary>
    ''' Each find flag picks a severity to look for, and the matching ByRef flag reports whether one
    ''' was found.
    ''' </summary>
    Sub BrokenRuleExists(ByVal findError As Boolean, ByVal findWarning As Boolean, ByVal findInformation As Boolean,
                         ByRef errorFound As Boolean, ByRef warningFound As Boolean, ByRef informationFound As Boolean)
    Function GetBrokenRuleInfo() As List(Of BrokenRuleInfo)
    ''' <summary>
    ''' Takes the caller's list2 to fill, with ObjectLevel and TreeLevel for the current depth.
    ''' </summary>
    Sub GetAllChildrenBrokenRules(ByVal list2 As List(Of BrokenRuleInfo), ByVal ObjectLevel As String, ByVal TreeLevel As Integer)

  End Interface
End Namespace
