' Read-only detail view of a single service model, fetched by id through the
' [sv].[getServiceModelDetailInfo] stored procedure, or by code through a scalar lookup that
' resolves the id first. The fetch fills only the scalar properties and sets IsValid when a row
' came back. The contract, meter, bulletin, error and product lists are each fetched by the
' model's Id the first time their property is read, then kept on the object. Reading only Code
' therefore costs one fetch, and each list costs its own call only when it is first used.
Imports System.Text
Imports System.Reflection
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Common

Namespace Service

    ''' <summary>
    ''' Read Only Service Model DetailInfo Class
    ''' </summary>
<Serializable()> _
Public NotInheritable Class ServiceModelDetailInfo
    Inherits CalvefenReadOnlyBase(Of ServiceModelDetailInfo)

#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ''' <summary>
    ''' Identity 
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    ''' <summary>
    ''' Code
    ''' </summary>
    Public ReadOnly Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property


    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    ''' <summary>
    ''' Description
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
    ''' <summary>
    ''' Extended Description
    ''' </summary>
    Public ReadOnly Property ExtendedDescription() As String
        Get
            Return GetProperty(_ExtendedDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    ''' <summary>
    ''' Is Active
    ''' </summary>
    Public ReadOnly Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
    End Property

    ''' <summary>
    ''' Each list property below follows the same pattern: FieldExists is false until the first
    ''' read, which loads the list for the current Id, and later reads return that same list
    ''' instance.
    ''' </summary>
    Private Shared ReadOnly _ContractsProperty As PropertyInfo(Of ServiceModelContractDetailInfoList) = RegisterProperty(Of ServiceModelContractDetailInfoList)(Function(c) c.Contracts)
    ''' <summary>
    ''' Get ServiceModelContractDetailInfoList
    ''' </summary>
    Public ReadOnly Property Contracts() As ServiceModelContractDetailInfoList
        Get
            If Not (FieldManager.FieldExists(_ContractsProperty)) Then
                ' Uses Id, so this is only meaningful after a successful fetch; on an object whose
                ' IsValid is False, Id still holds its default of 0.
                LoadProperty(_ContractsProperty, ServiceModelContractDetailInfoList.GetList(Id))
            End If
            Return GetProperty(_ContractsProperty)
        End Get
    End Property

    Private Shared ReadOnly _MetersProperty As PropertyInfo(Of ServiceModelMeterDetailInfoList) = RegisterProperty(Of ServiceModelMeterDetailInfoList)(Function(c) c.Meters)
    ''' <summary>
    ''' Get ServiceModelMeterDetailInfoList
    ''' </summary>
    Public ReadOnly Property Meters() As ServiceModelMeterDetailInfoList
        Get
            If Not (FieldManager.FieldExists(_MetersProperty)) Then
                LoadProperty(_MetersProperty, ServiceModelMeterDetailInfoList.GetList(Id))
            End If
            Return GetProperty(_MetersProperty)
        End Get
    End Property


    Private Shared ReadOnly _BulletinsProperty As PropertyInfo(Of ServiceModelBulletinDetailInfoList) = RegisterProperty(Of ServiceModelBulletinDetailInfoList)(Function(c) c.Bulletins)
    ''' <summary>
    ''' Get ServiceModelBulletinDetailInfoList
    ''' </summary>
    Public ReadOnly Property Bulletins() As ServiceModelBulletinDetailInfoList
        Get
            If Not (FieldManager.FieldExists(_BulletinsProperty)) Then
                LoadProperty(_BulletinsProperty, ServiceModelBulletinDetailInfoList.GetList(Id))
            End If
            Return GetProperty(_BulletinsProperty)
        End Get
    End Property


    Private Shared ReadOnly _ErrorsProperty As PropertyInfo(Of ServiceModelErrorDetailInfoList) = RegisterProperty(Of ServiceModelErrorDetailInfoList)(Function(c) c.Errors)
    ''' <summary>
    ''' Get ServiceModelErrorDetailInfoList
    ''' </summary>
    Public ReadOnly Property Errors() As ServiceModelErrorDetailInfoList
        Get
            If Not (FieldManager.FieldExists(_ErrorsProperty)) Then
                LoadProperty(_ErrorsProperty, ServiceModelErrorDetailInfoList.GetList(Id))
            End If
            Return GetProperty(_ErrorsProperty)
        End Get
    End Property


    Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of ServiceModelProductDetailInfoList) = RegisterProperty(Of ServiceModelProductDetailInfoList)(Function(c) c.Products)
    ''' <summary>
    ''' Get ServiceModelProductInfoList
    ''' </summary>
    Public ReadOnly Property Products() As ServiceModelProductDetailInfoList
        Get
            If Not (FieldManager.FieldExists(_ProductsProperty)) Then
                LoadProperty(_ProductsProperty, ServiceModelProductDetailInfoList.GetList(Id))
            End If
            Return GetProperty(_ProductsProperty)
        End Get
    End Property

    ''' <summary>
    ''' Starts False and is set only when the stored procedure returns a row, so callers can tell a
    ''' missing model from a found one. The factories return an object either way.
    ''' </summary>
    Private _isValid As Boolean = False

    Public ReadOnly Property IsValid As Boolean
        Get
            Return _isValid
        End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()

    End Sub

    Public Shared Function GetObject(ByVal Id As Integer) As ServiceModelDetailInfo
        ' Wraps the id in a SingleCriteria so the data portal routes the call to the matching
        ' DataPortal_Fetch overload.
        Return DataPortal.Fetch(Of ServiceModelDetailInfo)(New SingleCriteria(Of ServiceModelDetailInfo, Integer)(Id))
    End Function

    Public Shared Function GetObject(ByVal code As String) As ServiceModelDetailInfo
        ' Looks up the id for the code in [sv].[ServiceModel], passing the code as @Code rather
        ' than formatting it into the text. When no row matches, the nullable result is Nothing
        ' and GetValueOrDefault gives 0, so the id fetch below runs with 0.
        Dim modelId = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}" & vbNewLine & _
                                                    "                                                    WHERE {2} = @Code", _
                                                                  "ServiceModelId", _
                                                                  "[sv].[ServiceModel]", _
                                                                  "Code"), "@Code", code).GetValueOrDefault(0)
        ' For an unknown code the result is whatever the fetch for id 0 produces, so check IsValid
        ' on the returned object.
        Return GetObject(modelId)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Runs on a fresh instance created by the data portal. The connection, command and reader are
    ''' each disposed by their Using blocks even when the read throws.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceModelDetailInfo, Integer))
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = cm.Connection.CreateCommand
                ' Unlike the list fetches in the other classes, this one calls a stored procedure
                ' instead of building SELECT text.
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[getServiceModelDetailInfo]"
                ' criteria.Value is the id passed to GetObject, which is 0 for an unresolved code.
                cmd.Parameters.AddWithValue("@ServiceModelId", criteria.Value)
                Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' Only the first row is read. If there is none, every property keeps its
                    ' default and IsValid stays False.
                    If (dr.Read()) Then
                        _isValid = True
                        LoadProperty(_IdProperty, dr.GetInteger("ServiceModelId"))
                        LoadProperty(_CodeProperty, dr.GetString("Code"))
                        LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                        LoadProperty(_ExtendedDescriptionProperty, dr.GetString("ExtendedDescription"))
                        ' The column is named IsActive in the result but is exposed here as
                        ' Active.
                        LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
                    End If
                End Using
            End Using
        End Using
    End Sub

#End Region

End Class

End Namespace
