' Lets a line expose its meter billing details as one read-only info object.
Option Explicit On
Option Strict On


Namespace Service.Transaction

    Public Interface IMeterBillingDetail

#Region "  Properties  "

        ReadOnly Property MeterBillingDetails As MeterBillingLineDetailInfo

#End Region

    End Interface

End Namespace
