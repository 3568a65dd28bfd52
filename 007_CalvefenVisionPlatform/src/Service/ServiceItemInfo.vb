' Holds one row of a service item list, filled from the current row of a reader that the calling
' list owns. Each related entity's code and description columns are combined into one display
' string by FormatCodeAndDescription, so this class keeps no related objects or ids apart from its
' own Id. Custom fields are fetched from the same reader only when the extended-property list
' grants access. Otherwise ExtendedProperties returns Nothing.
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Commands.CommonCommands
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace Service

    ''' <summary>
    ''' Serializable so the object can travel with its parent list through the data portal.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceItemInfo
        Inherits CalvefenReadOnlyBase(Of ServiceItemInfo)
        Implements IExtendedPropertyInfoList

#Region " Business Methods "

#Region " Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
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

        Private _UniqueIdentifier As String
        Public ReadOnly Property UniqueIdentifier() As String
            Get
                Return _UniqueIdentifier
            End Get
        End Property

        Private _Group As String
        Public ReadOnly Property [Group]() As String
            Get
                Return _Group
            End Get
        End Property

        Private _Customer As String
        Public ReadOnly Property Customer() As String
            Get
                Return _Customer
            End Get
        End Property

        Private _SortCode As String
        Public ReadOnly Property SortCode() As String
            Get
                Return _SortCode
            End Get
        End Property

        Private _Product As String
        Public ReadOnly Property Product() As String
            Get
                Return _Product
            End Get
        End Property

        Private _FixedAsset As String
        Public ReadOnly Property FixedAsset() As String
            Get
                Return _FixedAsset
            End Get
        End Property

        Private _Model As String
        Public ReadOnly Property Model() As String
            Get
                Return _Model
            End Get
        End Property

        Private _Active As Boolean
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property

        ''' <summary>
        ''' Stays Nothing unless Child_Fetch passed the CanAccess check.
        ''' </summary>
        Private _extendedProperties As CustomFields(Of ServiceItemInfo)
        Public ReadOnly Property ExtendedProperties() As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _extendedProperties
            End Get
        End Property
#End Region

#End Region

#Region " Constructors "

        Private Sub New()
            ' prevent direct creation

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend limits creation to this assembly. The caller must already have moved the reader
        ''' to a row, because Child_Fetch reads the current row without calling Read.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceItemInfo
            Return DataPortal.FetchChild(Of ServiceItemInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Runs through FetchChild with the same reader and reads only the current row. Shadows
        ''' hides any base member with this name.
        ''' </summary>
        Private Shadows Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            _Id = edr.GetInteger("ServiceItemId")
            _Code = edr.GetString("Code")
            _Description = edr.GetString("Description")
            _UniqueIdentifier = edr.GetString("UniqueIdentifier")
            ' The code and description columns for each related entity are combined into one
            ' display string, so callers only get text for these and cannot look up the related
            ' record.
            _Group = FormatCodeAndDescription(edr.GetString("ServiceGroupCode"), edr.GetString("ServiceGroupDescription"))
            _Customer = FormatCodeAndDescription(edr.GetString("CustomerCode"), edr.GetString("CustomerName"))
            _SortCode = FormatCodeAndDescription(edr.GetString("SortCodeCode"), edr.GetString("SortCodeDescription"))
            _Product = FormatCodeAndDescription(edr.GetString("ProductCode"), edr.GetString("ProductDescription"))
            _FixedAsset = FormatCodeAndDescription(edr.GetString("FixedAssetCode"), edr.GetString("FixedAssetDescription"))
            _Model = FormatCodeAndDescription(edr.GetString("ModelCode"), edr.GetString("ModelDescription"))
            _Active = edr.GetBoolean("IsActive")

            If Enquiry.ExtendedPropertyInfoList.CanAccess Then
                ' The custom fields are fetched with this item's id and the same reader, so their
                ' loader reads from the row this method is reading.
                _extendedProperties = DataPortal.FetchChild(Of CustomFields(Of ServiceItemInfo))(_Id, edr)
            End If

        End Sub

#End Region

    End Class


End Namespace
