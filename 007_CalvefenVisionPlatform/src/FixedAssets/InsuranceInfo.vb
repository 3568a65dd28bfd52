' Read-only snapshot of one insurance policy row, built only through GetObject from a reader
' already positioned by its caller. Child_Fetch copies the current row's columns into plain
' fields, and the properties return those fields unchanged. Supplier and type are not kept as ids.
' They are kept as display text formed from their code and name columns, and are empty when the
' related id is zero or negative.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets
''' -----------------------------------------------------------------------------
''' Project	 : Platform
''' Class	 : InsuranceInfo
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' <see cref="Insurance" /> description.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
<Serializable()>
Public NotInheritable Class InsuranceInfo
    Inherits CalvefenReadOnlyBase(Of InsuranceInfo)

#Region " Business Methods "

    ''' <summary>
    ''' Filled from the InsuranceId column, not from a column named Id.
    ''' </summary>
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

    Private _ExtendedDescription As String
    Public ReadOnly Property ExtendedDescription() As String
        Get
            Return _ExtendedDescription
        End Get
    End Property

    ''' <summary>
    ''' Read from the IsActive column.
    ''' </summary>
    Private _Active As Boolean
    Public ReadOnly Property Active() As Boolean
        Get
            Return _Active
        End Get
    End Property

    Private _PolicyStartDate As Date
    Public ReadOnly Property PolicyStartDate() As Date
        Get
            Return _PolicyStartDate
        End Get
    End Property

    ''' <summary>
    ''' Nullable, unlike PolicyStartDate, because it is read with GetNullableDateTime.
    ''' </summary>
    Private _PolicyExpiryDate As Date?
    Public ReadOnly Property PolicyExpiryDate() As Date?
        Get
            Return _PolicyExpiryDate
        End Get
    End Property

    Private _PolicyNumber As String
    Public ReadOnly Property PolicyNumber() As String
        Get
            Return _PolicyNumber
        End Get
    End Property

    ''' <summary>
    ''' Holds display text such as "T1 (Fire)", or an empty string when no type is set; see
    ''' Child_Fetch.
    ''' </summary>
    Private _InsuranceType As String
    Public ReadOnly Property InsuranceType() As String
        Get
            Return _InsuranceType
        End Get
    End Property

    Private _InsuranceSupplier As String
    Public ReadOnly Property InsuranceSupplier() As String
        Get
            Return _InsuranceSupplier
        End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private so that instances come only from GetObject through the data portal.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads a <see cref="InsuranceInfo" /> object from the database, based on given criteria.
    ''' </summary>
    ''' <param name="dr">The data reader.</param>
    ''' <returns>A reference to the fetched <see cref="InsuranceInfo" /> object.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As InsuranceInfo

        ' Uses FetchChild, so Child_Fetch consumes the reader's current row. The caller must
        ' already have called Read and is the one that advances the reader.
        Return DataPortal.FetchChild(Of InsuranceInfo)(dr)

    End Function

#End Region

#Region " Data Access "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads a <see cref="InsuranceInfo" /> object from the database, based on given criteria.
    ''' </summary>
    ''' <param name="edr">The data reader.</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            _Id = .GetInteger("InsuranceId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _ExtendedDescription = .GetString("ExtendedDescription")
            _Active = .GetBoolean("IsActive")
            _PolicyStartDate = .GetDateTime("PolicyStartDate")
            _PolicyExpiryDate = .GetNullableDateTime("PolicyExpiryDate")
            _PolicyNumber = .GetString("PolicyNumber")
            ' With InsuranceSupplierId 5, code "S01" and name "Main Cover", this gives "S01 (Main
            ' Cover)". With an id of 0 or below, the code and name columns are not read and the
            ' result is String.Empty.
            _InsuranceSupplier = If(.GetInteger("InsuranceSupplierId") <= 0, String.Empty, String.Format("{0} ({1})", .GetString("InsuranceSupplierCode"), .GetString("InsuranceSupplierName")))
            ' The type follows the same rule: InsuranceTypeId 3 with code "T1" and description
            ' "Fire" gives "T1 (Fire)".
            _InsuranceType = If(.GetInteger("InsuranceTypeId") <= 0, String.Empty, String.Format("{0} ({1})", .GetString("InsuranceTypeCode"), .GetString("InsuranceTypeDescription")))
        End With

    End Sub

#End Region

End Class
End Namespace
