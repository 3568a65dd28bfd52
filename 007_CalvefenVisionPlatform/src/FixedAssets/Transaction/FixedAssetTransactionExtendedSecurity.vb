' Provides two permission checks, one for correcting fixed asset journals and one for correcting
' depreciation runs. Each check asks the current principal whether it may access an object named
' by this class's full type name, a dot, and the method's name.
Namespace FixedAssets.Transaction

    Public Class FixedAssetTransactionExtendedSecurity

        Private Sub New()
        End Sub

        Public Shared Function CanCorrectFixedAssetJournal() As Boolean
            Dim Principal As Security.Principal = Security.Principal.CurrentPrincipal

            Return Principal.CanAccessObject($"{GetType(FixedAssetTransactionExtendedSecurity).FullName}.{NameOf(CanCorrectFixedAssetJournal)}")
        End Function

        Public Shared Function CanCorrectDepreciationRun() As Boolean
            Dim Principal As Security.Principal = Security.Principal.CurrentPrincipal

            Return Principal.CanAccessObject($"{GetType(FixedAssetTransactionExtendedSecurity).FullName}.{NameOf(CanCorrectDepreciationRun)}")
        End Function

    End Class

End Namespace
