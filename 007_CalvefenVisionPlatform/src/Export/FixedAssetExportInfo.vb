' Holds one read-only fixed-asset row for export. The row flattens the asset's codes and their
' descriptions, its remarks, make and model, maintenance state, depreciation settings and, when
' permitted, its custom fields. A caller with an open ExtendedSafeDataReader calls GetObject,
' which goes through the CSLA data portal's FetchChild to run Child_Fetch against the reader's
' current row. Child_Fetch copies each column into a registered property with LoadProperty, and
' after that the object offers only getters that read values back through GetProperty with the
' same shared PropertyInfo. The custom fields sit outside the registered properties in a plain
' field and are fetched from the same reader, keyed by the asset Id.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Export
''' <summary>
''' Serializable lets the CSLA data portal carry the object between tiers. The
''' TypeDescriptionProvider attribute makes TypeDescriptor, and so any data binding or grid that
''' relies on it, ask CalvefenTypeDescriptionProvider for this type's property descriptions instead
''' of using plain reflection.
''' </summary>
<Serializable>
<TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of FixedAssetExportInfo)))>
Public Class FixedAssetExportInfo
    Inherits CalvefenReadOnlyBase(Of FixedAssetExportInfo)
    Implements Calvefen.Vision.Platform.Common.Enquiry.IExtendedPropertyInfoList

#Region "Business Methods"
#Region " Properties & Methods "
#Region " Properties "

    ''' <summary>
    ''' Every value here follows one pattern: a shared PropertyInfo registered once per type from a
    ''' lambda naming the property, a getter that reads through GetProperty, and a LoadProperty call
    ''' in Child_Fetch as its only writer. Id overrides the base class's Id, so code holding the
    ''' object as its base type gets the FixedAssetId column.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Code and Description are filled from the FixedAssetCode and FixedAssetDescription columns,
    ''' not from columns of the same name. A column rename must therefore be matched in Child_Fetch,
    ''' not here.
    ''' </summary>
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
    Public ReadOnly Property ExtendedDescription() As String
        Get
            Return GetProperty(_ExtendedDescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' Read with GetBoolean, so IsActive is a plain Boolean with no separate unknown state.
    ''' </summary>
    Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
    Public ReadOnly Property IsActive() As Boolean
        Get
            Return GetProperty(_IsActiveProperty)
        End Get
    End Property

    ''' <summary>
    ''' Group, sort code, analysis code, asset type, property type, location and custodian are each
    ''' stored as a pair. The code comes from a column ending in Code, for example GroupCode or
    ''' SortCodeCode, and its text comes from the matching Description column.
    ''' </summary>
    Private Shared ReadOnly _GroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Group)
    Public ReadOnly Property [Group]() As String
        Get
            Return GetProperty(_GroupProperty)
        End Get
    End Property

    Private Shared ReadOnly _GroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupDescription)
    Public ReadOnly Property GroupDescription() As String
        Get
            Return GetProperty(_GroupDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
    Public ReadOnly Property SortCode() As String
        Get
            Return GetProperty(_SortCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _SortCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeDescription)
    Public ReadOnly Property SortCodeDescription() As String
        Get
            Return GetProperty(_SortCodeDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)
    Public ReadOnly Property AnalysisCode() As String
        Get
            Return GetProperty(_AnalysisCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)
    Public ReadOnly Property AnalysisCodeDescription() As String
        Get
            Return GetProperty(_AnalysisCodeDescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' Like the other lookup pairs, AssetType holds the code from AssetTypeCode while
    ''' AssetTypeDescription holds the text shown beside it. The two are loaded independently and
    ''' are not checked against each other.
    ''' </summary>
    Private Shared ReadOnly _AssetTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssetType)
    Public ReadOnly Property AssetType() As String
        Get
            Return GetProperty(_AssetTypeProperty)
        End Get
    End Property

    Private Shared ReadOnly _AssetTypeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssetTypeDescription)
    Public ReadOnly Property AssetTypeDescription() As String
        Get
            Return GetProperty(_AssetTypeDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _PropertyTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PropertyType)
    Public ReadOnly Property PropertyType() As String
        Get
            Return GetProperty(_PropertyTypeProperty)
        End Get
    End Property

    Private Shared ReadOnly _PropertyTypeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PropertyTypeDescription)
    Public ReadOnly Property PropertyTypeDescription() As String
        Get
            Return GetProperty(_PropertyTypeDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _LocationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Location)
    Public ReadOnly Property Location() As String
        Get
            Return GetProperty(_LocationProperty)
        End Get
    End Property

    Private Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationDescription)
    Public ReadOnly Property LocationDescription() As String
        Get
            Return GetProperty(_LocationDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _CustodianProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Custodian)
    Public ReadOnly Property Custodian() As String
        Get
            Return GetProperty(_CustodianProperty)
        End Get
    End Property

    Private Shared ReadOnly _CustodianDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustodianDescription)
    Public ReadOnly Property CustodianDescription() As String
        Get
            Return GetProperty(_CustodianDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _BarcodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Barcode)
    Public ReadOnly Property Barcode() As String
        Get
            Return GetProperty(_BarcodeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Remarks, AcquisitionRemarks, DisposalRemarks, TechnicalRemarks, MaintenanceRemarks and Notes
    ''' are separate free-text columns. Each is stored exactly as GetString returns it.
    ''' </summary>
    Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
    Public ReadOnly Property Remarks() As String
        Get
            Return GetProperty(_RemarksProperty)
        End Get
    End Property

    Private Shared ReadOnly _AcquisitionRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AcquisitionRemarks)
    Public ReadOnly Property AcquisitionRemarks() As String
        Get
            Return GetProperty(_AcquisitionRemarksProperty)
        End Get
    End Property

    Private Shared ReadOnly _DisposalRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DisposalRemarks)
    Public ReadOnly Property DisposalRemarks() As String
        Get
            Return GetProperty(_DisposalRemarksProperty)
        End Get
    End Property

    Private Shared ReadOnly _MakeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Make)
    Public ReadOnly Property Make() As String
        Get
            Return GetProperty(_MakeProperty)
        End Get
    End Property

    Private Shared ReadOnly _ModelProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Model)
    Public ReadOnly Property Model() As String
        Get
            Return GetProperty(_ModelProperty)
        End Get
    End Property

    ''' <summary>
    ''' ModelYear is Integer? and is read with GetNullableInteger. An asset with no recorded year
    ''' yields Nothing rather than a zero year, so callers must test HasValue before using it.
    ''' </summary>
    Private Shared ReadOnly _ModelYearProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(c) c.ModelYear)
    Public ReadOnly Property ModelYear() As Integer?
        Get
            Return GetProperty(_ModelYearProperty)
        End Get
    End Property

    Private Shared ReadOnly _SerialNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SerialNumber)
    Public ReadOnly Property SerialNumber() As String
        Get
            Return GetProperty(_SerialNumberProperty)
        End Get
    End Property

    ''' <summary>
    ''' WarrantyExpiryDate is read with GetNullableDateTime, so a missing warranty date stays
    ''' Nothing instead of becoming a default Date.
    ''' </summary>
    Private Shared ReadOnly _WarrantyExpiryDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.WarrantyExpiryDate)
    Public ReadOnly Property WarrantyExpiryDate() As Date?
        Get
            Return GetProperty(_WarrantyExpiryDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _TechnicalRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TechnicalRemarks)
    Public ReadOnly Property TechnicalRemarks() As String
        Get
            Return GetProperty(_TechnicalRemarksProperty)
        End Get
    End Property

    ''' <summary>
    ''' MaintenanceSupplier takes the MaintenanceSupplierCode column. Its text partner is a Name,
    ''' loaded from MaintenanceSupplierName, rather than a Description like the other pairs.
    ''' </summary>
    Private Shared ReadOnly _MaintenanceSupplierProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MaintenanceSupplier)
    Public ReadOnly Property MaintenanceSupplier() As String
        Get
            Return GetProperty(_MaintenanceSupplierProperty)
        End Get
    End Property

    Private Shared ReadOnly _MaintenanceSupplierNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MaintenanceSupplierName)
    Public ReadOnly Property MaintenanceSupplierName() As String
        Get
            Return GetProperty(_MaintenanceSupplierNameProperty)
        End Get
    End Property

    Private Shared ReadOnly _AssetConditionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssetCondition)
    Public ReadOnly Property AssetCondition() As String
        Get
            Return GetProperty(_AssetConditionProperty)
        End Get
    End Property

    Private Shared ReadOnly _AssetConditionDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssetConditionDescription)
    Public ReadOnly Property AssetConditionDescription() As String
        Get
            Return GetProperty(_AssetConditionDescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' NextMaintenanceDate is nullable for the same reason as the warranty date. UnderMaintenance,
    ''' just below, is a separate Boolean column, so the two values are not derived from each other.
    ''' </summary>
    Private Shared ReadOnly _NextMaintenanceDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.NextMaintenanceDate)
    Public ReadOnly Property NextMaintenanceDate() As Date?
        Get
            Return GetProperty(_NextMaintenanceDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _UnderMaintenanceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UnderMaintenance)
    Public ReadOnly Property UnderMaintenance() As Boolean
        Get
            Return GetProperty(_UnderMaintenanceProperty)
        End Get
    End Property

    Private Shared ReadOnly _MaintenanceRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MaintenanceRemarks)
    Public ReadOnly Property MaintenanceRemarks() As String
        Get
            Return GetProperty(_MaintenanceRemarksProperty)
        End Get
    End Property

    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
    Public ReadOnly Property Notes() As String
        Get
            Return GetProperty(_NotesProperty)
        End Get
    End Property


    Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
    Public ReadOnly Property DocumentFolder() As String
        Get
            Return GetProperty(_DocumentFolderProperty)
        End Get
    End Property

    ''' <summary>
    ''' This is a plain field, not a registered property, so LoadProperty and GetProperty do not
    ''' manage it. It keeps Nothing unless Child_Fetch finds that access is allowed. Its type
    ''' argument is FixedAssets.FixedAssetInfo rather than this export type.
    ''' </summary>
    Private _extendedProperties As Common.Enquiry.CustomFields(Of FixedAssets.FixedAssetInfo)
    ''' <summary>
    ''' Exposed as ICustomFields to satisfy IExtendedPropertyInfoList, and tagged by the
    ''' ExtendedPropertyObject attribute with the key FixedAsset. Anything reading it must allow for
    ''' Nothing when access was denied at fetch time.
    ''' </summary>
    <Core.ExtendedProperties.ExtendedPropertyObject("FixedAsset")>
    Public ReadOnly Property ExtendedProperties As Common.Enquiry.ICustomFields Implements Common.Enquiry.IExtendedPropertyInfoList.ExtendedProperties
        Get
            Return _extendedProperties
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The depreciation book and method follow the same code-and-description pairing as the other
    ''' lookups. They are read from columns named DepreciationBookCode, DepreciationBookDescription,
    ''' DepreciationMethodCode and DepreciationMethodDescription.
    ''' </summary>
    Private Shared ReadOnly _DepreciationBookProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DepreciationBook)
    Public ReadOnly Property DepreciationBook() As String
        Get
            Return GetProperty(_DepreciationBookProperty)
        End Get
    End Property

    Private Shared ReadOnly _DepreciationBookDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DepreciationBookDescription)
    Public ReadOnly Property DepreciationBookDescription() As String
        Get
            Return GetProperty(_DepreciationBookDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _DepreciationMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DepreciationMethod)
    Public ReadOnly Property DepreciationMethod() As String
        Get
            Return GetProperty(_DepreciationMethodProperty)
        End Get
    End Property

    Private Shared ReadOnly _DepreciationMethodDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DepreciationMethodDescription)
    Public ReadOnly Property DepreciationMethodDescription() As String
        Get
            Return GetProperty(_DepreciationMethodDescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' Read with GetDecimal, so the percentage keeps whatever fractional digits the column holds.
    ''' It is stored as given, without scaling.
    ''' </summary>
    Private Shared ReadOnly _DepreciationPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DepreciationPercentage)
    Public ReadOnly Property DepreciationPercentage() As Decimal
        Get
            Return GetProperty(_DepreciationPercentageProperty)
        End Get
    End Property

    Private Shared ReadOnly _DepreciationFrequencyProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DepreciationFrequency)
    Public ReadOnly Property DepreciationFrequency() As String
        Get
            Return GetProperty(_DepreciationFrequencyProperty)
        End Get
    End Property

    ''' <summary>
    ''' DepreciationStartDate and DepreciationEndDate are plain Date values read with GetDateTime
    ''' rather than GetNullableDateTime. Unlike the warranty and maintenance dates, they can never
    ''' be Nothing.
    ''' </summary>
    Private Shared ReadOnly _DepreciationStartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DepreciationStartDate)
    Public ReadOnly Property DepreciationStartDate() As Date
        Get
            Return GetProperty(_DepreciationStartDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _DepreciationEndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DepreciationEndDate)
    Public ReadOnly Property DepreciationEndDate() As Date
        Get
            Return GetProperty(_DepreciationEndDateProperty)
        End Get
    End Property

    ''' <summary>
    ''' DepreciationDays, DepreciationMonths and DepreciationYears are declared Decimal, but
    ''' Child_Fetch loads them with GetInteger. The Integer widens to Decimal, so the value is
    ''' always whole: a column holding 36 months is stored as 36D, never 36.5.
    ''' </summary>
    Private Shared ReadOnly _DepreciationDaysProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DepreciationDays)
    Public ReadOnly Property DepreciationDays As Decimal
        Get
            Return GetProperty(_DepreciationDaysProperty)
        End Get
    End Property

    Private Shared ReadOnly _DepreciationMonthsProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DepreciationMonths)
    Public ReadOnly Property DepreciationMonths As Decimal
        Get
            Return GetProperty(_DepreciationMonthsProperty)
        End Get
    End Property

    Private Shared ReadOnly _DepreciationYearsProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DepreciationYears)
    Public ReadOnly Property DepreciationYears As Decimal
        Get
            Return GetProperty(_DepreciationYearsProperty)
        End Get
    End Property

    ''' <summary>
    ''' DepreciationSalvageValue and DepreciationFinalRoundingAmount come from the SalvageValue and
    ''' FinalRoundingAmount columns, which lack the Depreciation prefix used by the property names.
    ''' </summary>
    Private Shared ReadOnly _DepreciationSalvageValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DepreciationSalvageValue)
    Public ReadOnly Property DepreciationSalvageValue As Decimal
        Get
            Return GetProperty(_DepreciationSalvageValueProperty)
        End Get
    End Property

    Private Shared ReadOnly _DepreciationFinalRoundingAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DepreciationFinalRoundingAmount)
    Public ReadOnly Property DepreciationFinalRoundingAmount As Decimal
        Get
            Return GetProperty(_DepreciationFinalRoundingAmountProperty)

        End Get
    End Property

    ''' <summary>
    ''' DepreciationTotalUnits stays an Integer, loaded with GetInteger from the TotalUnits column.
    ''' Unlike the day, month and year counts, it is not widened to Decimal.
    ''' </summary>
    Private Shared ReadOnly _DepreciationTotalUnitsProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DepreciationTotalUnits)
    Public ReadOnly Property DepreciationTotalUnits As Integer
        Get
            Return GetProperty(_DepreciationTotalUnitsProperty)
        End Get
    End Property

#End Region
#End Region

#Region " Data Access "
    ''' <summary>
    ''' Friend, so only code in this assembly can build one. FetchChild creates the object as a
    ''' child and hands dr to Child_Fetch. Nothing here calls Read, so the caller must position the
    ''' reader on a row and call this once per row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Platform.Core.Data.ExtendedSafeDataReader) As FixedAssetExportInfo
        Return DataPortal.FetchChild(Of FixedAssetExportInfo)(dr)
    End Function

    ''' <summary>
    ''' Runs only through the data portal from GetObject. Inside the With block, every line calls a
    ''' typed getter on edr by column name. The getter chosen for each column fixes the stored type,
    ''' so a column whose database type changes must be matched here.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Platform.Core.Data.ExtendedSafeDataReader)
        With edr
            ' Id must be loaded before the custom fields are fetched further down, because that
            ' fetch passes Id. Moving this line below it would hand the fetch the Integer default
            ' of 0 instead of the asset's key.
            LoadProperty(_IdProperty, .GetInteger("FixedAssetId"))
            LoadProperty(_CodeProperty, .GetString("FixedAssetCode"))
            LoadProperty(_DescriptionProperty, .GetString("FixedAssetDescription"))
            LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
            LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
            LoadProperty(_GroupProperty, .GetString("GroupCode"))
            LoadProperty(_GroupDescriptionProperty, .GetString("GroupDescription"))
            LoadProperty(_SortCodeProperty, .GetString("SortCodeCode"))
            LoadProperty(_SortCodeDescriptionProperty, .GetString("SortCodeDescription"))
            LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
            LoadProperty(_AssetTypeProperty, .GetString("AssetTypeCode"))
            LoadProperty(_AssetTypeDescriptionProperty, .GetString("AssetTypeDescription"))
            LoadProperty(_PropertyTypeProperty, .GetString("PropertyTypeCode"))
            LoadProperty(_PropertyTypeDescriptionProperty, .GetString("PropertyTypeDescription"))
            LoadProperty(_LocationProperty, .GetString("LocationCode"))
            LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
            LoadProperty(_CustodianProperty, .GetString("CustodianCode"))
            LoadProperty(_CustodianDescriptionProperty, .GetString("CustodianDescription"))
            LoadProperty(_BarcodeProperty, .GetString("Barcode"))
            LoadProperty(_MaintenanceSupplierProperty, .GetString("MaintenanceSupplierCode"))
            LoadProperty(_MaintenanceSupplierNameProperty, .GetString("MaintenanceSupplierName"))
            LoadProperty(_AssetConditionProperty, .GetString("AssetConditionCode"))
            LoadProperty(_AssetConditionDescriptionProperty, .GetString("AssetConditionDescription"))
            ' The nullable getters used here and for ModelYear and WarrantyExpiryDate are the only
            ' places where a database null survives as Nothing. The string and Boolean getters
            ' return whatever ExtendedSafeDataReader gives for a null.
            LoadProperty(_NextMaintenanceDateProperty, .GetNullableDateTime("NextMaintenanceDate"))
            LoadProperty(_UnderMaintenanceProperty, .GetBoolean("UnderMaintenance"))
            LoadProperty(_MaintenanceRemarksProperty, .GetString("MaintenanceRemarks"))
            LoadProperty(_RemarksProperty, .GetString("Remarks"))
            LoadProperty(_AcquisitionRemarksProperty, .GetString("AcquisitionRemarks"))
            LoadProperty(_DisposalRemarksProperty, .GetString("DisposalRemarks"))
            LoadProperty(_MakeProperty, .GetString("Make"))
            LoadProperty(_ModelProperty, .GetString("Model"))
            LoadProperty(_ModelYearProperty, .GetNullableInteger("ModelYear"))
            LoadProperty(_SerialNumberProperty, .GetString("SerialNumber"))
            LoadProperty(_WarrantyExpiryDateProperty, .GetNullableDateTime("WarrantyExpiryDate"))
            LoadProperty(_TechnicalRemarksProperty, .GetString("TechnicalRemarks"))
            LoadProperty(_NotesProperty, .GetString("Notes"))
            LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
            ' Custom fields are fetched only when ExtendedPropertyInfoList.CanAccess is true.
            ' Otherwise the field keeps Nothing, and ExtendedProperties returns Nothing for this
            ' row.
            If FixedAssets.Enquiry.ExtendedPropertyInfoList.CanAccess Then
                ' The child fetch receives the asset Id and the same reader, so it works against
                ' the current row as well. It runs between the column loads, and the depreciation
                ' columns are still read from edr after it returns.
                _extendedProperties = DataPortal.FetchChild(Of Common.Enquiry.CustomFields(Of FixedAssets.FixedAssetInfo))(Id, edr)
            End If

            ' The depreciation values are loaded last, after the custom fields. Their properties
            ' are declared after the region holding the other values but are filled the same way.
            LoadProperty(_DepreciationBookProperty, .GetString("DepreciationBookCode"))
            LoadProperty(_DepreciationBookDescriptionProperty, .GetString("DepreciationBookDescription"))
            LoadProperty(_DepreciationMethodProperty, .GetString("DepreciationMethodCode"))
            LoadProperty(_DepreciationMethodDescriptionProperty, .GetString("DepreciationMethodDescription"))
            LoadProperty(_DepreciationPercentageProperty, .GetDecimal("DepreciationPercentage"))
            LoadProperty(_DepreciationFrequencyProperty, .GetString("DepreciationFrequency"))
            LoadProperty(_DepreciationStartDateProperty, .GetDateTime("DepreciationStartDate"))
            LoadProperty(_DepreciationEndDateProperty, .GetDateTime("DepreciationEndDate"))
            LoadProperty(_DepreciationDaysProperty, .GetInteger("DepreciationDays"))
            LoadProperty(_DepreciationMonthsProperty, .GetInteger("DepreciationMonths"))
            LoadProperty(_DepreciationYearsProperty, .GetInteger("DepreciationYears"))
            ' Here the property name and the column name diverge, as noted on the property. The
            ' same is true for FinalRoundingAmount and TotalUnits below.
            LoadProperty(_DepreciationSalvageValueProperty, .GetDecimal("SalvageValue"))
            LoadProperty(_DepreciationFinalRoundingAmountProperty, .GetDecimal("FinalRoundingAmount"))
            LoadProperty(_DepreciationTotalUnitsProperty, .GetInteger("TotalUnits"))
        End With
    End Sub
#End Region

End Class
End Namespace
