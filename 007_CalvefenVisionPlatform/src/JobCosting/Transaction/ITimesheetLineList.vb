' Gives a timesheet's line collection a way back to its owning transaction and a factory for new
' lines of a chosen line type.
Option Explicit On
Option Strict On

Imports Calvefen.Vision.Platform.JobCosting.Transaction

Namespace JobCosting.Transaction

    Public Interface ITimesheetLineList

        ReadOnly Property RootParent As ITimesheetTransaction

        Function AddNew(type As Core.Enumerations.TimesheetLineType) As TimesheetLine

    End Interface

End Namespace
