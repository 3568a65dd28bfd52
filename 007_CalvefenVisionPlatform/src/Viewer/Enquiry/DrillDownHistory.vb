' Holds the shared text constant for drill-down details.
Option Explicit On
Option Strict On

Namespace Viewer.Enquiry

    Public Module DrillDownHistory
        Public Const DRILL_DOWN_DETAILS_TEXT As String = "Drill Down Details..."
    End Module

End Namespace
