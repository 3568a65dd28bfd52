Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace Inventory

    ''' <summary>
    ''' Provides information about a Product record
    ''' that can be assembled via a Bill of Materials.
    ''' </summary>
    <Serializable()>
    Public Class AssemblyInfo
        Inherits CalvefenReadOnlyBase(Of AssemblyInfo)

#Region " Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _ProductId As Integer
        Public ReadOnly Property ProductId() As Integer
            Get
                Return _ProductId
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _ProductActive As Boolean
        Public ReadOnly Property ProductActive() As Boolean
            Get
                Return _ProductActive
            End Get
        End Property

        Private _CanManufacture As Boolean
        Public ReadOnly Property CanManufacture() As Boolean
            Get
                Return _CanManufacture
            End Get
        End Property

        Private _CanManufactureOnDemand As Boolean
        Public ReadOnly Property CanManufactureOnDemand() As Boolean
            Get
                Return _CanManufactureOnDemand
            End Get
        End Property

        Private _CanManufactureOnDelivery As Boolean
        Public ReadOnly Property CanManufactureOnDelivery() As Boolean
            Get
                Return _CanManufactureOnDelivery
            End Get
        End Property

        Private _IsExplodable As Boolean
        Public ReadOnly Property IsExplodable() As Boolean
            Get
                Return _IsExplodable
            End Get
        End Property

        Private _ShowComponents As Boolean
        Public ReadOnly Property ShowComponents() As Boolean
            Get
                Return _ShowComponents
            End Get
        End Property

        <Obsolete("Use property ProductActive or CanManufacture instead")>
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return Me.ProductActive
            End Get
        End Property

        <Obsolete("Use property CanManufactureOnDemand instead")>
        Public ReadOnly Property CanManufactureOnTheFly() As Boolean
            Get
                Return Me.CanManufactureOnDemand
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As AssemblyInfo
            Return DataPortal.FetchChild(Of AssemblyInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal dr As Core.Data.ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("AssemblyId")
                _ProductId = .GetInteger("ProductId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _ProductActive = .GetBoolean("IsActive")
                _CanManufacture = .GetBoolean("CanManufacture")
                _CanManufactureOnDemand = .GetBoolean("CanManufactureOnTheFly")
                _CanManufactureOnDelivery = .GetBoolean("CanManufactureOnDelivery")
                _ShowComponents = .GetBoolean("ShowComponents")
                _IsExplodable = .GetBoolean("IsExplodable")
            End With
        End Sub

#End Region

    End Class

End Namespace
