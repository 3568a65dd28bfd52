' Defines one sealed Reminder subclass for each kind of object a reminder can be attached to. The
' classes differ only in the fixed ReminderType their Type property returns. Each offers a shared
' GetObject factory that uses the Id it is given to choose between a data portal create and a
' fetch. The chosen integer is passed in a SingleCriteria typed on the Reminder base class.
' SupplierReminder alone adds a Friend overload that stores a per-instance flag after the create
' or fetch has returned. Its BypassSecurityChecks override then reports that flag.
Imports Csla

Namespace Common

#Region " Account Reminder "

    ''' <summary>
    ''' A reminder attached to a GL Account
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class AccountReminder
        Inherits Reminder

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Fixed discriminator for this subclass. It ignores instance state, so every
        ''' AccountReminder reports GeneralLedger.
        ''' </summary>
        Public Overrides ReadOnly Property Type() As Core.Enumerations.ReminderType
            Get
                Return Core.Enumerations.ReminderType.GeneralLedger
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' An Id of zero or below means a new reminder: ParentId becomes the criteria value of a
        ''' create, so GetObject(0, 42) carries 42. A positive Id fetches that existing reminder and
        ''' ParentId is not used, so GetObject(17, 42) carries only 17.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer, ByVal ParentId As Integer) As AccountReminder
            If Id <= 0 Then
                Return DataPortal.Create(Of AccountReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(ParentId))
            Else
                Return DataPortal.Fetch(Of AccountReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(Id))
            End If
        End Function


#End Region

    End Class

#End Region

#Region " Customer Reminder "

    ''' <summary>
    ''' A reminder attached to a Customer
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CustomerReminder
        Inherits Reminder

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Constant for every instance, with no dependence on loaded data.
        ''' </summary>
        Public Overrides ReadOnly Property Type() As Core.Enumerations.ReminderType
            Get
                Return Core.Enumerations.ReminderType.Customer
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Same create-or-fetch choice as the other subclasses. Negative Ids are handled like zero
        ''' and lead to a create under ParentId.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer, ByVal ParentId As Integer) As CustomerReminder
            If Id <= 0 Then
                Return DataPortal.Create(Of CustomerReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(ParentId))
            Else
                Return DataPortal.Fetch(Of CustomerReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(Id))
            End If
        End Function

#End Region

    End Class

#End Region

#Region " Supplier Reminder "

    ''' <summary>
    ''' A reminder attached to a Supplier
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SupplierReminder
        Inherits Reminder

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Constant Supplier discriminator for every instance.
        ''' </summary>
        Public Overrides ReadOnly Property Type() As Core.Enumerations.ReminderType
            Get
                Return Core.Enumerations.ReminderType.Supplier
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Public path. The object it returns keeps the field default of False for bypassing
        ''' security checks.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer, ByVal ParentId As Integer) As SupplierReminder
            If Id <= 0 Then
                Return DataPortal.Create(Of SupplierReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(ParentId))
            Else
                Return DataPortal.Fetch(Of SupplierReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(Id))
            End If
        End Function

        ''' <summary>
        ''' Friend overload, callable only from within this assembly. It makes the same
        ''' create-or-fetch choice as the public overload, then records the caller's flag on the
        ''' returned object.
        ''' </summary>
        Friend Shared Function GetObject(ByVal Id As Integer, ByVal ParentId As Integer, ByVal ByPassSecurityChecks As Boolean) As SupplierReminder
            Dim _supplierReminder As SupplierReminder = Nothing
            If Id <= 0 Then
                _supplierReminder = DataPortal.Create(Of SupplierReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(ParentId))

            Else
                _supplierReminder = DataPortal.Fetch(Of SupplierReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(Id))

            End If

            ' The flag is assigned only after Create or Fetch has returned. During that create or
            ' fetch, the instance still holds the initial False.
            _supplierReminder._bypassSecurityChecks = ByPassSecurityChecks

            Return _supplierReminder

        End Function

#End Region

#Region " Security Overrides "

        ''' <summary>
        ''' Per-instance flag starting at False. It is not marked NonSerialized, so it is serialized
        ''' with the object and travels with it in later data portal calls.
        ''' </summary>
        Private _bypassSecurityChecks As Boolean = False
        ''' <summary>
        ''' Reports the stored flag instead of a constant, so the behavior depends on which factory
        ''' produced this instance.
        ''' </summary>
        Protected Overrides ReadOnly Property BypassSecurityChecks() As Boolean
            Get
                Return _bypassSecurityChecks
            End Get
        End Property

#End Region

    End Class

#End Region

#Region " Product Reminder "

    ''' <summary>
    ''' A reminder attached to a Product
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ProductReminder
        Inherits Reminder

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Constant Product discriminator for every instance.
        ''' </summary>
        Public Overrides ReadOnly Property Type() As Core.Enumerations.ReminderType
            Get
                Return Core.Enumerations.ReminderType.Product
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Id &lt;= 0 creates under ParentId; any positive Id fetches that reminder and ignores
        ''' ParentId.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer, ByVal ParentId As Integer) As ProductReminder
            If Id <= 0 Then
                Return DataPortal.Create(Of ProductReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(ParentId))
            Else
                Return DataPortal.Fetch(Of ProductReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(Id))
            End If
        End Function

#End Region

    End Class

#End Region

#Region " Job Reminder "

    ''' <summary>
    ''' A reminder attached to a Job
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class JobReminder
        Inherits Reminder

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Constant Job discriminator for every instance.
        ''' </summary>
        Public Overrides ReadOnly Property Type() As Core.Enumerations.ReminderType
            Get
                Return Core.Enumerations.ReminderType.Job
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' GetObject(0, 7) creates with criteria value 7, while GetObject(3, 7) fetches reminder 3.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer, ByVal ParentId As Integer) As JobReminder
            If Id <= 0 Then
                Return DataPortal.Create(Of JobReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(ParentId))
            Else
                Return DataPortal.Fetch(Of JobReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(Id))
            End If
        End Function

#End Region

    End Class

#End Region

#Region " Structured Product Reminder "

    ''' <summary>
    ''' A reminder attached to a Structured Product
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class StructuredProductReminder
        Inherits Reminder

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Constant StructuredProduct discriminator for every instance.
        ''' </summary>
        Public Overrides ReadOnly Property Type() As Core.Enumerations.ReminderType
            Get
                Return Core.Enumerations.ReminderType.StructuredProduct
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Same branching rule: only the sign of Id decides between create and fetch, and just one
        ''' of the two integers reaches the data portal.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer, ByVal ParentId As Integer) As StructuredProductReminder
            If Id <= 0 Then
                Return DataPortal.Create(Of StructuredProductReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(ParentId))
            Else
                Return DataPortal.Fetch(Of StructuredProductReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(Id))
            End If
        End Function

#End Region

    End Class

#End Region

#Region " Project Reminder "

    ''' <summary>
    ''' A reminder attached to a Project
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ProjectReminder
        Inherits Reminder

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Constant Project discriminator for every instance.
        ''' </summary>
        Public Overrides ReadOnly Property Type() As Core.Enumerations.ReminderType
            Get
                Return Core.Enumerations.ReminderType.Project
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Id &lt;= 0 creates under ParentId; a positive Id fetches and ignores ParentId.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer, ByVal ParentId As Integer) As ProjectReminder
            If Id <= 0 Then
                Return DataPortal.Create(Of ProjectReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(ParentId))
            Else
                Return DataPortal.Fetch(Of ProjectReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(Id))
            End If
        End Function

#End Region

    End Class

#End Region

#Region " Fixed Asset Reminder "

    ''' <summary>
    ''' A reminder attached to a Fixed Asset
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class FixedAssetReminder
        Inherits Reminder

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Constant FixedAsset discriminator for every instance.
        ''' </summary>
        Public Overrides ReadOnly Property Type() As Core.Enumerations.ReminderType
            Get
                Return Core.Enumerations.ReminderType.FixedAsset
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Follows the same create-or-fetch rule as the other subclasses.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer, ByVal ParentId As Integer) As FixedAssetReminder
            If Id <= 0 Then
                Return DataPortal.Create(Of FixedAssetReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(ParentId))
            Else
                Return DataPortal.Fetch(Of FixedAssetReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(Id))
            End If
        End Function
#End Region

    End Class

#End Region

#Region " Insurance Reminder "

    ''' <summary>
    ''' A reminder attached to an Insurance
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class InsuranceReminder
        Inherits Reminder

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Constant Insurance discriminator for every instance.
        ''' </summary>
        Public Overrides ReadOnly Property Type() As Core.Enumerations.ReminderType
            Get
                Return Core.Enumerations.ReminderType.Insurance
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Id &lt;= 0 creates under ParentId; a positive Id fetches that reminder.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer, ByVal ParentId As Integer) As InsuranceReminder
            If Id <= 0 Then
                Return DataPortal.Create(Of InsuranceReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(ParentId))
            Else
                Return DataPortal.Fetch(Of InsuranceReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(Id))
            End If
        End Function
#End Region

    End Class

#End Region

#Region " Service Item Reminder "

    ''' <summary>
    ''' A reminder attached to a Service Item
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceItemReminder
        Inherits Reminder

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Constant ServiceItem discriminator for every instance.
        ''' </summary>
        Public Overrides ReadOnly Property Type() As Core.Enumerations.ReminderType
            Get
                Return Core.Enumerations.ReminderType.ServiceItem
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Follows the same create-or-fetch rule as the other subclasses.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer, ByVal ParentId As Integer) As ServiceItemReminder
            If Id <= 0 Then
                Return DataPortal.Create(Of ServiceItemReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(ParentId))
            Else
                Return DataPortal.Fetch(Of ServiceItemReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(Id))
            End If
        End Function
#End Region

    End Class

#End Region

#Region " Campaign Reminder "

    ''' <summary>
    ''' A reminder whose Type reports the Campaign member. Otherwise it is built exactly like the
    ''' other subclasses in this file.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CampaignReminder
        Inherits Reminder

#Region " Business Properties & Methods "

        Public Overrides ReadOnly Property Type() As Core.Enumerations.ReminderType
            Get
                Return Core.Enumerations.ReminderType.Campaign
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Id &lt;= 0 creates under ParentId; a positive Id fetches that reminder and ignores
        ''' ParentId.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer, ByVal ParentId As Integer) As CampaignReminder
            If Id <= 0 Then
                Return DataPortal.Create(Of CampaignReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(ParentId))
            Else
                Return DataPortal.Fetch(Of CampaignReminder)(New Csla.SingleCriteria(Of Reminder, Integer)(Id))
            End If
        End Function

#End Region

    End Class

#End Region

End Namespace
