' Reasons a site licence constraint can fail; Expired takes the default value 0.
Option Explicit On
Option Strict On

Namespace Licensing

    Public Enum InvalidSiteLicenseConstraintTypes
        Expired
        ComputerName
        DomainName
        SqlServerName
    End Enum

End Namespace
