Option Explicit On
Option Strict On

Namespace Validation

    <Flags()> _
    Public Enum ValidationRuleState
        ''' <summary>
        ''' The state outside the CheckRules(state) overloads: the default, equal to PropertyHasChanged.
        ''' </summary>
        Unknown = 0
        PropertyHasChanged = 0
        OnFetch = 1
        OnUpdate = 2

        ''' <summary>
        ''' Both this and All equal 3, so the two names compare equal.
        ''' </summary>
        FetchAndUpdate = 3 ' This is for convenience. Just a bitwise or.

        All = 3 ' This is for convenience. Just a bitwise or.
    End Enum

End Namespace
