' Defines the task activity: its fixed ActivityType and CRM task defaults for category, priority
' and status, set before base creation.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.ContactManagement.Transaction
Imports Calvefen.Vision.Platform.Core

Namespace ContactManagement.Transaction
    <Serializable()> _
    Public Class Task
        Inherits Activity(Of Task)

#Region " Public Properties "

        Public Overrides ReadOnly Property ActivityType() As Calvefen.Vision.Platform.Core.Enumerations.ActivityType
            Get
                Return Calvefen.Vision.Platform.Core.Enumerations.ActivityType.Task
            End Get
        End Property

        ''' <summary>
        ''' Delegates every name to the base check, so unlike Email and Remark, a task leaves DueOn
        ''' writable wherever the base allows it.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Data Access "

        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_CategoryProperty, Defaults.CRM.TaskCategory)
            LoadProperty(_PriorityProperty, Defaults.CRM.TaskPriority)
            LoadProperty(_StatusProperty, Defaults.CRM.TaskStatus)
            MyBase.DataPortal_Create()
        End Sub

#End Region

    End Class
End Namespace
