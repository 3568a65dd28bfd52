' Job timesheet history: the constructor sets ObjectTypeId to Job on the auto-property that
' overrides TimesheetHistory's one.
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace JobCosting.Enquiry
    Public Class JobTimeSheetHistory
        Inherits TimesheetHistory(Of JobTimeSheetHistory)

        Public Sub New()
            ObjectTypeId = Core.Enumerations.ObjectType.Job
        End Sub

        Public Overrides Property ObjectTypeId As Core.Enumerations.ObjectType
    End Class
End Namespace
