' Customer-specific change log list that inherits the generic enquiry change log list and reports
' the Customer log type to it.
Imports Calvefen.Vision.Platform.Common.Enquiry
Namespace Debtors.Enquiry
<Serializable()> _
Public Class ChangeLogInfoList
    Inherits Calvefen.Vision.Platform.Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList)


    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides ReadOnly Property LogType As ChangeLogTypes
        Get
            Return ChangeLogTypes.Customer
        End Get
    End Property

End Class
End Namespace
