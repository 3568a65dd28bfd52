' Loads one fixed asset group row from [fa].[FixedAssetGroup] into a read-only CSLA object, found
' either by its integer key or by its code. The code lookup first turns the code into a key with a
' scalar query, then goes through the same data portal fetch as the key lookup. The fetch copies
' the plain columns into managed properties and keeps the seven account keys in private integer
' fields. Each account property turns its key into an AccountDetailInfo only the first time it is
' read. IsValid reports whether the fetch found a row at all.
Imports System.ComponentModel.DataAnnotations
Imports System.Text
Imports Csla
Imports Csla.Rules
Imports Csla.Rules.CommonRules
Imports Calvefen.Vision.Platform.Core.Controls
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core.Resources
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.FixedAssets
Imports Calvefen.Vision.Platform.Core

Namespace FixedAssets

''' <summary>
''' Marked Serializable so the CSLA data portal can move instances between tiers.
''' </summary>
<Serializable()>
Public NotInheritable Class FixedAssetGroupDetailInfo : Inherits CalvefenReadOnlyBase(Of FixedAssetGroupDetailInfo)

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Overrides the base class key and reads it through the registered _IdProperty, so it stays 0
    ''' until DataPortal_Fetch loads a row.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    ''' <summary>
    ''' Static registration that ties the CSLA field metadata to the Id property named by the
    ''' lambda; the other managed properties below follow the same pattern.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As FixedAssetGroupDetailInfo) c.Id)

    Public ReadOnly Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As FixedAssetGroupDetailInfo) c.Code)

    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As FixedAssetGroupDetailInfo) c.Description)

    ''' <summary>
    ''' All seven account properties share this pattern. FieldExists is False until LoadProperty has
    ''' stored a value, so the first read calls AccountDetailInfo.GetObject with the key saved by
    ''' DataPortal_Fetch, and later reads return the stored object. Reading one account does not
    ''' load any of the others.
    ''' </summary>
    Public ReadOnly Property AcquisitionControl() As AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_AcquisitionControlProperty) Then
                LoadProperty(_AcquisitionControlProperty, AccountDetailInfo.GetObject(_AcquisitionControlId))
            End If
            Return GetProperty(_AcquisitionControlProperty)
        End Get
    End Property
    ''' <summary>
    ''' Filled from the AcquisitionAccountId column during the fetch. It is a plain field, not a
    ''' managed property, and stays 0 when no row was found, in which case the getter still passes 0
    ''' to AccountDetailInfo.GetObject.
    ''' </summary>
    Private _AcquisitionControlId As Integer
    Private Shared ReadOnly _AcquisitionControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Function(c As FixedAssetGroupDetailInfo) c.AcquisitionControl)

    Public ReadOnly Property DisposalControl() As AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_DisposalControlProperty) Then
                LoadProperty(_DisposalControlProperty, AccountDetailInfo.GetObject(_DisposalControlId))
            End If
            Return GetProperty(_DisposalControlProperty)
        End Get
    End Property
    Private _DisposalControlId As Integer
    Private Shared ReadOnly _DisposalControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Function(c As FixedAssetGroupDetailInfo) c.DisposalControl)

    Public ReadOnly Property DepreciationControl() As AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_DepreciationControlProperty) Then
                LoadProperty(_DepreciationControlProperty, AccountDetailInfo.GetObject(_DepreciationControlId))
            End If
            Return GetProperty(_DepreciationControlProperty)
        End Get
    End Property
    Private _DepreciationControlId As Integer
    Private Shared ReadOnly _DepreciationControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Function(c As FixedAssetGroupDetailInfo) c.DepreciationControl)

    Public ReadOnly Property AccumulatedDepreciationControl() As AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_AccumulatedDepreciationControlProperty) Then
                LoadProperty(_AccumulatedDepreciationControlProperty, AccountDetailInfo.GetObject(_AccumulatedDepreciationControlId))
            End If
            Return GetProperty(_AccumulatedDepreciationControlProperty)
        End Get
    End Property
    Private _AccumulatedDepreciationControlId As Integer
    Private Shared ReadOnly _AccumulatedDepreciationControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Function(c As FixedAssetGroupDetailInfo) c.AccumulatedDepreciationControl)

    Public ReadOnly Property GainOnDisposalControl() As AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_GainOnDisposalControlProperty) Then
                LoadProperty(_GainOnDisposalControlProperty, AccountDetailInfo.GetObject(_GainOnDisposalControlId))
            End If
            Return GetProperty(_GainOnDisposalControlProperty)
        End Get
    End Property
    Private _GainOnDisposalControlId As Integer
    Private Shared ReadOnly _GainOnDisposalControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Function(c As FixedAssetGroupDetailInfo) c.GainOnDisposalControl)

    Public ReadOnly Property LossOnDisposalControl() As AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_LossOnDisposalControlProperty) Then
                LoadProperty(_LossOnDisposalControlProperty, AccountDetailInfo.GetObject(_LossOnDisposalControlId))
            End If
            Return GetProperty(_LossOnDisposalControlProperty)
        End Get
    End Property
    Private _LossOnDisposalControlId As Integer
    Private Shared ReadOnly _LossOnDisposalControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Function(c As FixedAssetGroupDetailInfo) c.LossOnDisposalControl)

    Public ReadOnly Property MaintenanceControl() As AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_MaintenanceControlProperty) Then
                LoadProperty(_MaintenanceControlProperty, AccountDetailInfo.GetObject(_MaintenanceControlId))
            End If
            Return GetProperty(_MaintenanceControlProperty)
        End Get
    End Property
    Private _MaintenanceControlId As Integer
    Private Shared ReadOnly _MaintenanceControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Function(c As FixedAssetGroupDetailInfo) c.MaintenanceControl)

    ''' <summary>
    ''' Mirrors the IsActive column of the group row.
    ''' </summary>
    Public ReadOnly Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
    End Property
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Function(c As FixedAssetGroupDetailInfo) c.Active)

#End Region

#Region "Exposed Properties"

    ''' <summary>
    ''' True only after DataPortal_Fetch reads a matching row. A GetObject call for an unknown key
    ''' or code still returns an object, with IsValid False and default values, rather than Nothing.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            Return _isValid
        End Get
    End Property
    ''' <summary>
    ''' Starts as False, so a fetch that reads no row leaves it False.
    ''' </summary>
    Private _isValid As Boolean = False

#End Region

#Region " Factory Methods"

    Private Sub New()

        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Wraps the key in a SingleCriteria. DataPortal.Fetch then creates the instance through the
    ''' private constructor and sends it to the DataPortal_Fetch overload that takes this criteria
    ''' type.
    ''' </summary>
    Public Shared Function GetObject(ByVal Id As Integer) As FixedAssetGroupDetailInfo

        Return DataPortal.Fetch(Of FixedAssetGroupDetailInfo)(New SingleCriteria(Of FixedAssetGroupDetailInfo, Integer)(Id))

    End Function

    ''' <summary>
    ''' Resolves the code to FixedAssetGroupId with a parameterized SELECT, then hands off to the
    ''' key overload. When the scalar comes back as Nothing, GetValueOrDefault turns it into 0. For
    ''' example, an unknown code "XYZ" becomes GetObject(0), which yields IsValid False unless a
    ''' group with key 0 exists.
    ''' </summary>
    Public Shared Function GetObject(ByVal code As String) As FixedAssetGroupDetailInfo

        ' The code travels as the @Code parameter; String.Format only inserts the fixed column and
        ' table names.
        Dim Id As Integer = ScalarCommand.Execute(Of Integer?)( _
                                                String.Format( _
                                                                "SELECT {0} FROM {1}" & vbNewLine & _
                                                                "                                                    WHERE {2} = @Code", _
                                                                "FixedAssetGroupId", _
                                                                "[fa].[FixedAssetGroup]", _
                                                                "Code" _
                                                                ), "@Code", code).GetValueOrDefault(0)

        Return GetObject(Id)

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Opens the platform company connection. The nested Using blocks dispose the reader, the
    ''' command and the manager in reverse order, even when an exception escapes.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of FixedAssetGroupDetailInfo, Integer))

        Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = Ctx.Connection.CreateCommand

                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format( _
                                    "SELECT * " & vbNewLine & _
                                    "                              FROM {0} " & vbNewLine & _
                                    "                              WHERE {1} = @GroupId", _
                                    "[fa].[FixedAssetGroup]", _
                                    "FixedAssetGroupId")

                ' criteria.Value is the key that GetObject passed in.
                cmd.Parameters.AddWithValue("@GroupId", criteria.Value)

                Using drMain As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With drMain

                        ' Only the first row is read; any further rows are ignored.
                        If .Read Then
                            _isValid = True
                            ' The account keys are stored in fields rather than loaded as
                            ' properties, so no AccountDetailInfo fetch happens here. Each account
                            ' is fetched later by its own getter.
                            _AcquisitionControlId = .GetInteger("AcquisitionAccountId")
                            _DisposalControlId = .GetInteger("DisposalAccountId")
                            _DepreciationControlId = .GetInteger("DepreciationAccountId")
                            _AccumulatedDepreciationControlId = .GetInteger("AccumulatedDepreciationAccountId")
                            _GainOnDisposalControlId = .GetInteger("GainOnDisposalAccountId")
                            _LossOnDisposalControlId = .GetInteger("LossOnDisposalAccountId")
                            _MaintenanceControlId = .GetInteger("MaintenanceAccountId")

                            ' LoadProperty stores the values directly, without the authorization
                            ' checks that GetProperty applies on read. This lets a read-only
                            ' object fill itself.
                            LoadProperty(_IdProperty, .GetInteger("FixedAssetGroupId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                        End If
                    End With
                End Using
            End Using
        End Using

    End Sub

#End Region

End Class

End Namespace
