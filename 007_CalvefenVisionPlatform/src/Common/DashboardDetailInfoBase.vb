' Base for dashboard detail objects whose CanAccess checks the current principal against the
' concrete type's full name alone, without any id.
Namespace Common

    <Serializable()> _
    Public MustInherit Class DashboardDetailInfoBase(Of T As DashboardDetailInfoBase(Of T))
        Inherits Core.CalvefenReadOnlyBase(Of T)


#Region " Security... "

        Public Shared Function CanAccess() As Boolean

            Return Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal.CanAccessObject(GetType(T).FullName)

        End Function

#End Region

    End Class

End Namespace
