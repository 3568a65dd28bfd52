' Holds one fixed asset as a read-only row for enquiry lists, filled from the current row of an
' ExtendedSafeDataReader that a caller such as FixedAssetInfoList supplies. GetObject hands the
' reader to the data portal, which calls Child_Fetch. That method copies plain columns into the
' auto-property backing fields and folds each linked lookup record into a single display string.
' Custom field values are loaded from the same row only when the user may access extended property
' enquiry; otherwise ExtendedProperties stays Nothing.
Imports System.ComponentModel.DataAnnotations
Imports Csla

Imports Calvefen.Vision.Platform.Core
Imports data = Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Extensions


Namespace FixedAssets

  ''' <summary>
  ''' Serializable so the data portal can carry the object across tiers; with the private
  ''' constructor, instances come only through GetObject.
  ''' </summary>
  <Serializable()> _
Public NotInheritable Class FixedAssetInfo
    Inherits CalvefenReadOnlyBase(Of FixedAssetInfo)
        Implements IExtendedPropertyInfoList

#Region " Business Methods "

#Region " Properties "

    Public Overrides ReadOnly Property Id As Integer
    Public ReadOnly Property Code As String
    Public ReadOnly Property Description As String
    Public ReadOnly Property ExtendedDescription As String
    Public ReadOnly Property Active As Boolean
    Public ReadOnly Property NextMaintenanceDate As Nullable(Of Date)
    Public ReadOnly Property WarrantyExpiryDate As Nullable(Of Date)
    Public ReadOnly Property Make As String
    Public ReadOnly Property Model As String
    Public ReadOnly Property ModelYear As Integer
    Public ReadOnly Property SerialNumber As String
    Public ReadOnly Property MaintenanceSupplier As String
    Public ReadOnly Property Group As String
    Public ReadOnly Property Custodian As String
    Public ReadOnly Property AssetType As String
    Public ReadOnly Property AssetCondition As String
    Public ReadOnly Property PropertyType As String
    Public ReadOnly Property Location As String
    Public ReadOnly Property SortCode As String
    Public ReadOnly Property UnderMaintenance As Boolean

    ''' <summary>
    ''' Backing store for ExtendedProperties, left Nothing unless Child_Fetch found extended
    ''' property enquiry access.
    ''' </summary>
    Private _extendedProperties As CustomFields(Of FixedAssetInfo)
    Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
        Get
            Return _extendedProperties
        End Get
    End Property

#End Region

#End Region

#Region " Factory Methods "

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Reads the reader's current row without advancing it, so the caller owns the Read loop.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As data.ExtendedSafeDataReader) As FixedAssetInfo

        Return DataPortal.FetchChild(Of FixedAssetInfo)(dr)

    End Function


#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As data.ExtendedSafeDataReader)

        With edr
            ' The underscore names are the compiler-generated backing fields of the read-only auto
            ' properties, which is the only way to set them after construction.
            _Id = .GetInteger("FixedAssetId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _ExtendedDescription = .GetString("ExtendedDescription")
            _Active = .GetBoolean("IsActive")
            _NextMaintenanceDate = .GetNullableDateTime("NextMaintenanceDate")
            _WarrantyExpiryDate = .GetNullableDateTime("WarrantyExpiryDate")
            _Make = .GetString("Make")
            _Model = .GetString("Model")
            _ModelYear = .GetInteger("ModelYear")
            _SerialNumber = .GetString("SerialNumber")
            ' A linked record counts as absent when its id is zero or negative, which gives an
            ' empty string; otherwise code and name are joined, e.g. id 4, code SUP1 and name
            ' Spares gives "SUP1 (Spares)". Each lookup below repeats this pattern with its own
            ' columns.
            _MaintenanceSupplier = If(.GetInteger("MaintenanceSupplierId") <= 0, String.Empty, String.Format("{0} ({1})",
                                 .GetString("MaintenanceSupplierCode"), .GetString("MaintenanceSupplierName")))
            _Group = If(.GetInteger("GroupId") <= 0, String.Empty, String.Format("{0} ({1})",
                                                                       .GetString("GroupCode"), .GetString("GroupDescription")))
            _Custodian = If(.GetInteger("CustodianId") <= 0, String.Empty, String.Format("{0} ({1})",
                                                                             .GetString("CustodianCode"), .GetString("CustodianDescription")))
            _AssetType = If(.GetInteger("AssetTypeId") <= 0, String.Empty, String.Format("{0} ({1})",
                                                                             .GetString("AssetTypeCode"), .GetString("AssetTypeDescription")))
            _AssetCondition = If(.GetInteger("AssetConditionId") <= 0, String.Empty, String.Format("{0} ({1})",
                                                                             .GetString("AssetConditionCode"), .GetString("AssetConditionDescription")))
            _PropertyType = If(.GetInteger("PropertyTypeId") <= 0, String.Empty, String.Format("{0} ({1})",
                                                                             .GetString("PropertyTypeCode"), .GetString("PropertyTypeDescription")))
            _Location = If(.GetInteger("LocationId") <= 0, String.Empty, String.Format("{0} ({1})",
                                                                             .GetString("LocationCode"), .GetString("LocationDescription")))
            _SortCode = If(.GetInteger("SortCodeId") <= 0, String.Empty, String.Format("{0} ({1})",
                                                                             .GetString("SortCodeCode"), .GetString("SortCodeDescription")))
            _UnderMaintenance = .GetBoolean("UnderMaintenance")

            ' Runs last because the custom fields are fetched by _Id, which must already have been
            ' read from this row.
            If Enquiry.ExtendedPropertyInfoList.CanAccess Then
                _extendedProperties = DataPortal.FetchChild(Of CustomFields(Of FixedAssetInfo))(_Id, edr)
            End If
        End With


    End Sub

#End Region

End Class

End Namespace
