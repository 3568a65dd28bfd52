Imports Calvefen.Vision.Platform.Core
Imports System
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common
    ''' <summary>
    ''' Holds each module's default settings. Each one is loaded on first use and kept until
    ''' Invalidate. GetManager hands out one shared instance; an instance made with New keeps its
    ''' own separate cache.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class DefaultManager

#Region " Fields "

        ''' <summary>
        ''' Being Shared, this field is not serialized with an instance. A serialized DefaultManager
        ''' carries only its own cached defaults.
        ''' </summary>
        Private Shared _instance As DefaultManager

#End Region


#Region " Properties "

        ''' <summary>
        ''' Holds GL Defaults Object
        ''' </summary>
        Private _GLDefaults As GeneralLedger.DefaultInfo = Nothing

        ''' <summary>
        ''' Holds DR Defaults Object
        ''' </summary>
        Private _DRDefaults As Debtors.DefaultInfo = Nothing

        ''' <summary>
        ''' Holds CR Defaults Object
        ''' </summary>
        Private _CRDefaults As Creditors.DefaultInfo = Nothing

        ''' <summary>
        ''' Holds IC Defaults Object
        ''' </summary>
        Private _ICDefaults As Inventory.DefaultInfo = Nothing

        ''' <summary>
        ''' holds MF Defaults object
        ''' </summary>
        Private _MFDefaults As Inventory.Manufacture.DefaultInfo = Nothing

        ''' <summary>
        ''' Holds JC Defaults Object
        ''' </summary>
        Private _JCDefaults As JobCosting.DefaultInfo = Nothing

        ''' <summary>
        ''' Holds FA Defaults Object
        ''' </summary>
        Private _FADefaults As FixedAssets.DefaultInfo = Nothing

        ''' <summary>
        ''' Holds CB Defaults Object
        ''' </summary>
        Private _CBDefaults As Cashbook.DefaultInfo = Nothing

        ''' <summary>
        ''' Holds CM Defaults Object
        ''' </summary>
        Private _CMDefaults As Common.DefaultInfo = Nothing


        ''' <summary>
        ''' Holds SV Defaults Object
        ''' </summary>
        Private _SVDefaults As Service.DefaultInfo = Nothing

        ''' <summary>
        ''' Holds CRM Defaults Object
        ''' </summary>
        Private _CRMDefaults As ContactManagement.DefaultInfo = Nothing
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The shared instance is created on the first call and reused for as long as the
        ''' application domain lives.
        ''' </summary>
        Public Shared Function GetManager() As DefaultManager

            If _instance Is Nothing Then
                _instance = New DefaultManager
            End If

            Return _instance

        End Function

#End Region

#Region " Constructors "

        Public Sub New()
            ' require use of method
        End Sub

#End Region

        ''' <summary>
        ''' Gets the GL Defaults Object
        ''' </summary>
        Public ReadOnly Property GL() As GeneralLedger.DefaultInfo
            Get
                ' Loaded only while still Nothing. If GetObject returns Nothing, the next read
                ' tries again.
                If Me._GLDefaults Is Nothing Then
                    Me._GLDefaults = GeneralLedger.DefaultInfo.GetObject()
                End If

                Return Me._GLDefaults

            End Get
        End Property

        ''' <summary>
        ''' Gets the DR Defaults Object
        ''' </summary>
        Public ReadOnly Property DR() As Debtors.DefaultInfo
            Get
                ' Same lazy load as GL: fetched once, then served from the field until Invalidate
                ' clears it.
                If Me._DRDefaults Is Nothing Then
                    Me._DRDefaults = Debtors.DefaultInfo.GetObject()
                End If

                Return Me._DRDefaults

            End Get
        End Property


        ''' <summary>
        ''' Gets the CR Defaults Object
        ''' </summary>
        Public ReadOnly Property CR() As Creditors.DefaultInfo
            Get
                If Me._CRDefaults Is Nothing Then
                    Me._CRDefaults = Creditors.DefaultInfo.GetObject()
                End If

                Return Me._CRDefaults

            End Get
        End Property

        ''' <summary>
        ''' Gets the IC Defaults Object
        ''' </summary>
        Public ReadOnly Property IC() As Inventory.DefaultInfo
            Get
                If Me._ICDefaults Is Nothing Then
                    Me._ICDefaults = Inventory.DefaultInfo.GetObject()
                End If

                Return Me._ICDefaults

            End Get
        End Property

        ''' <summary>
        ''' Gets the MF Defaults Object
        ''' </summary>
        Public ReadOnly Property MF() As Inventory.Manufacture.DefaultInfo
            Get
                If Me._MFDefaults Is Nothing Then
                    ' Manufacturing defaults come from the Inventory.Manufacture namespace,
                    ' separate from the IC defaults.
                    Me._MFDefaults = Inventory.Manufacture.DefaultInfo.GetObject()
                End If

                Return Me._MFDefaults

            End Get
        End Property

        ''' <summary>
        ''' Gets the JC Defaults Object
        ''' </summary>
        Public ReadOnly Property JC() As JobCosting.DefaultInfo
            Get
                If Me._JCDefaults Is Nothing Then
                    Me._JCDefaults = JobCosting.DefaultInfo.GetObject()
                End If

                Return Me._JCDefaults

            End Get
        End Property

        ''' <summary>
        ''' Gets the FA Defaults Object
        ''' </summary>
        Public ReadOnly Property FA() As FixedAssets.DefaultInfo
            Get
                If Me._FADefaults Is Nothing Then
                    Me._FADefaults = FixedAssets.DefaultInfo.GetObject()
                End If

                Return Me._FADefaults

            End Get
        End Property

        ''' <summary>
        ''' Gets the CB Defaults Object
        ''' </summary>
        Public ReadOnly Property CB() As Cashbook.DefaultInfo
            Get
                If Me._CBDefaults Is Nothing Then
                    Me._CBDefaults = Cashbook.DefaultInfo.GetObject()
                End If

                Return Me._CBDefaults

            End Get
        End Property

        ''' <summary>
        ''' Gets the CM Defaults Object
        ''' </summary>
        Public ReadOnly Property CM() As DefaultInfo
            Get
                If Me._CMDefaults Is Nothing Then
                    ' Qualified with Common because the property type DefaultInfo resolves to this
                    ' namespace's class.
                    Me._CMDefaults = Common.DefaultInfo.GetObject()
                End If

                Return Me._CMDefaults

            End Get
        End Property


        ''' <summary>
        ''' Gets the SV Defaults Object
        ''' </summary>
        Public ReadOnly Property SV() As Service.DefaultInfo
            Get
                If Me._SVDefaults Is Nothing Then
                    Me._SVDefaults = Service.DefaultInfo.GetObject()
                End If

                Return Me._SVDefaults

            End Get
        End Property

        ''' <summary>
        ''' Gets the CRM Defaults Object
        ''' </summary>
        Public ReadOnly Property CRM() As ContactManagement.DefaultInfo
            Get
                If Me._CRMDefaults Is Nothing Then
                    Me._CRMDefaults = ContactManagement.DefaultInfo.GetObject()
                End If

                Return Me._CRMDefaults

            End Get
        End Property

        ''' <summary>
        ''' Invalidates the current Defaults
        ''' </summary>
        Public Sub Invalidate()

            ' Clears every cached module without reloading any of them. Each module is fetched
            ' again on its next read, so changed defaults appear only after this call.
            Me._GLDefaults = Nothing
            Me._DRDefaults = Nothing
            Me._CRDefaults = Nothing
            Me._ICDefaults = Nothing
            Me._MFDefaults = Nothing
            Me._JCDefaults = Nothing
            Me._CBDefaults = Nothing
            Me._CMDefaults = Nothing
            Me._FADefaults = Nothing
            Me._SVDefaults = Nothing
            Me._CRMDefaults = Nothing

        End Sub

    End Class
End Namespace
