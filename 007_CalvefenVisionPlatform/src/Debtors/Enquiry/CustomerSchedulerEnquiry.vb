Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enumerations
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors.Enquiry

''' <summary>
''' Adds nothing to the generic base except the object type below, so all scheduler behaviour comes
''' from SchedulerEnquiry(Of CustomerSchedulerEnquiry).
''' </summary>
<Serializable()> _
Public Class CustomerSchedulerEnquiry
    Inherits SchedulerEnquiry(Of CustomerSchedulerEnquiry)
    Implements ISchedulerEnquiry

    ''' <summary>
    ''' Empty and public, so callers can construct the enquiry directly.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property ObjectType As ObjectType
        Get
            ' Ties the shared scheduler enquiry to customer records.
            Return Core.Enumerations.ObjectType.Customer
        End Get
    End Property

End Class
End Namespace
