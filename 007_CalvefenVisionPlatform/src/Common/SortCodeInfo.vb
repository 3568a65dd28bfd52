' Holds one sort code row as a read-only child object in plain private fields. A parent passes a
' reader to GetObject, which has the data portal run Child_Fetch against the reader's current row.
' The object copies that row's columns and never moves the reader, so the caller's loop is
' responsible for advancing it.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Security.Permissions
Imports Calvefen.Vision.Platform.Core.Attributes

Namespace Common
    <Serializable()> _
    Public NotInheritable Class SortCodeInfo

        Inherits CalvefenReadOnlyBase(Of SortCodeInfo)

        ''' <summary>
        ''' Overrides the base Id with the value of the SortCodeId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property CustomerActive As Boolean
            Get
                Return _customerActive
            End Get
        End Property

        Public ReadOnly Property SupplierActive As Boolean
            Get
                Return _supplierActive
            End Get
        End Property

        Public ReadOnly Property ProductActive As Boolean
            Get
                Return _productActive
            End Get
        End Property

        Public ReadOnly Property JobActive As Boolean
            Get
                Return _jobActive
            End Get
        End Property

        Public ReadOnly Property AccountActive As Boolean
            Get
                Return _accountActive
            End Get
        End Property

        Public ReadOnly Property FixedAssetActive As Boolean
            Get
                Return _fixedAssetActive
            End Get
        End Property

        ''' <summary>
        ''' Named ServicesActive, but returns the value read from the ServiceActive column.
        ''' </summary>
        Public ReadOnly Property ServicesActive As Boolean
            Get
                Return _serviceActive
            End Get
        End Property

        ''' <summary>
        ''' Private, so instances are created only through the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Factory Methods"
        ''' <summary>
        ''' Friend, so only code in this assembly, such as a list fetch looping over rows, can build
        ''' items. The reader must already be positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SortCodeInfo
            Return DataPortal.FetchChild(Of SortCodeInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads by column name, so the column order of a SELECT * does not matter. Each name must
        ''' match a column the query returns.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("SortCodeId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _customerActive = .GetBoolean("CustomerActive")
                _supplierActive = .GetBoolean("SupplierActive")
                _jobActive = .GetBoolean("JobActive")
                _productActive = .GetBoolean("ProductActive")
                ' The AccountActive column lands in _accountActive and is exposed as
                ' AccountActive.
                _accountActive = .GetBoolean("AccountActive")
                _fixedAssetActive = .GetBoolean("FixedAssetActive")
                _serviceActive = .GetBoolean("ServiceActive")
            End With
        End Sub

#End Region

#Region "Definitions"

#Region "Declarations"

        ''' <summary>
        ''' Plain fields rather than registered properties. They travel with the object because the
        ''' class is marked Serializable.
        ''' </summary>
        Private _Id As Integer
        Private _code As String
        Private _description As String
        Private _customerActive As Boolean
        Private _supplierActive As Boolean
        Private _productActive As Boolean
        Private _jobActive As Boolean
        Private _accountActive As Boolean
        Private _fixedAssetActive As Boolean
        Private _serviceActive As Boolean

#End Region

#End Region

    End Class

End Namespace
