Namespace JobCosting.Resources

    ''' <summary>
    ''' Messages of the job-costing rules.
    ''' </summary>
    Public NotInheritable Class JobEnterpriseValidationMessages

        Public Const AccountNonExistent As String = "This account does not exist"
        Public Const InactiveStaff As String = "This staff is inactive"
        Public Const ProductTrackingNotSupported As String = "A product that needs tracking cannot be used here"

        Private Sub New()
        End Sub

    End Class

End Namespace
