' Defines the phone call activity: its fixed ActivityType, creation defaults taken from the CRM
' phone call settings, and extended properties loaded for the type name "PhoneCall".
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.ExtendedProperties

Namespace ContactManagement.Transaction
    <Serializable()> _
    Public Class PhoneCall
        Inherits Activity(Of PhoneCall)

#Region " Public Properties "

        Public Overrides ReadOnly Property ActivityType() As Calvefen.Vision.Platform.Core.Enumerations.ActivityType
            Get
                Return Calvefen.Vision.Platform.Core.Enumerations.ActivityType.PhoneCall
            End Get
        End Property

#End Region

#Region " Data Access "

        Private Sub New()

        End Sub

        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_CategoryProperty, Defaults.CRM.PhoneCallCategory)
            LoadProperty(_PriorityProperty, Defaults.CRM.PhoneCallPriority)
            LoadProperty(_StatusProperty, Defaults.CRM.PhoneCallStatus)
            ' GetList receives the class name and the Id as it stands before
            ' MyBase.DataPortal_Create runs, since this load comes first.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PhoneCall).Name, Me.Id))
            MyBase.DataPortal_Create()
        End Sub
#End Region

    End Class
End Namespace
