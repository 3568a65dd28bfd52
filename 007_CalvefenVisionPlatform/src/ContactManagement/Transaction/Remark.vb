' Defines the remark activity with its fixed ActivityType, CRM remark defaults for category,
' priority and status, and a write rule that keeps DueOn read-only.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.ContactManagement.Transaction
Imports Calvefen.Vision.Platform.Core

Namespace ContactManagement.Transaction
    <Serializable()> _
    Public Class Remark
        Inherits Activity(Of Remark)

#Region " Public Properties "

        Public Overrides ReadOnly Property ActivityType() As Calvefen.Vision.Platform.Core.Enumerations.ActivityType
            Get
                Return Calvefen.Vision.Platform.Core.Enumerations.ActivityType.Remark
            End Get
        End Property

        ''' <summary>
        ''' Any name other than the DueOn property's name falls through to the base check, so only
        ''' DueOn is blocked here.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_DueOnProperty.Name) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Defaults are loaded before the base create runs.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_CategoryProperty, Defaults.CRM.RemarkCategory)
            LoadProperty(_PriorityProperty, Defaults.CRM.RemarkPriority)
            LoadProperty(_StatusProperty, Defaults.CRM.RemarkStatus)
            MyBase.DataPortal_Create()
        End Sub
#End Region

    End Class
End Namespace
