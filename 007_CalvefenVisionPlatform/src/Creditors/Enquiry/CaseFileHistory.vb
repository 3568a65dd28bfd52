' Specialises the generic contact-management case file history for itself and reports its object
' type as Supplier through the overridden ObjectType property.
Namespace Creditors.Enquiry

    Public Class CaseFileHistory
        Inherits ContactManagement.Enquiry.CaseFileHistory(Of CaseFileHistory)

        Public Overrides ReadOnly Property ObjectType As Core.Enumerations.ObjectType
            Get
                Return Core.Enumerations.ObjectType.Supplier
            End Get
        End Property

    End Class

End Namespace
