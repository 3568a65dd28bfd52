' Exposes enquiry analytics results as a System.Data DataView.
Imports System.Data

Namespace Enquiry

    Public Interface IAnalytics

        ReadOnly Property Data() As DataView

    End Interface

End Namespace
