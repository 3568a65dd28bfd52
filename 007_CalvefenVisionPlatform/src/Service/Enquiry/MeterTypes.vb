' Kinds of meter owner, numbered from 1, so an unset value of 0 matches neither.
Option Strict On
Option Explicit On


Namespace Service.Enquiry

    Public Enum MeterTypes
        ServiceItem = 1
        ServiceModel = 2
    End Enum

End Namespace
