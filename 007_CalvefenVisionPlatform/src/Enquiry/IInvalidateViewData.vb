' Declares one InvalidateData call for enquiry views to implement.
Namespace Enquiry

    Public Interface IInvalidateViewData

        Sub InvalidateData()

    End Interface

End Namespace
