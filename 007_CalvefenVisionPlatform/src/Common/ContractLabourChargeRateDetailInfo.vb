' Represents one labour charge rate belonging to a contract, built from the current row of a data
' reader through the child data portal. Id, ContractId, charge type and charge rate are loaded
' into managed properties at fetch time. The labour rate is held only as an id in a plain field;
' the LabourRateDetailInfo it names is fetched the first time LabourRate is read and reused after
' that.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Namespace Common
    ''' <summary>
    ''' Read Only Child Object that provides Read Only access to a ContractLabourChargeRate.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ContractLabourChargeRateDetailInfo
        Inherits CalvefenReadOnlyBase(Of ContractLabourChargeRateDetailInfo)

#Region "Properties"


        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(Of Integer)(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)


        ''' <summary>
        ''' Private, so the owning contract's id is loaded but not exposed outside this class.
        ''' </summary>
        Private ReadOnly Property ContractId As Integer
            Get
                Return GetProperty(Of Integer)(_ContractIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _ContractIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ContractId)


        Private _LabourRateId As Integer
        Public ReadOnly Property LabourRate As Platform.JobCosting.LabourRateDetailInfo
            Get
                ' The first read fetches LabourRateDetailInfo by _LabourRateId, and later reads
                ' return that same cached instance.
                If Not FieldManager.FieldExists(_LabourRateProperty) Then
                    LoadProperty(_LabourRateProperty, Platform.JobCosting.LabourRateDetailInfo.GetObject(_LabourRateId))
                End If

                Return GetProperty(Of Platform.JobCosting.LabourRateDetailInfo)(_LabourRateProperty)
            End Get
        End Property
        Private Shared ReadOnly _LabourRateProperty As PropertyInfo(Of Platform.JobCosting.LabourRateDetailInfo) = RegisterProperty(Of Platform.JobCosting.LabourRateDetailInfo)(Function(c) c.LabourRate)

        Public ReadOnly Property ChargeRate As Decimal
            Get
                Return GetProperty(Of Decimal)(_ChargeRateProperty)
            End Get
        End Property
        Private Shared ReadOnly _ChargeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ChargeRate)

        ''' <summary>
        ''' Comes from the ContractChargeTypeId column, whose stored integer GetEnum maps onto a
        ''' ContractChargeType member.
        ''' </summary>
        Public ReadOnly Property ChargeType As Core.Enumerations.ContractChargeType
            Get
                Return GetProperty(Of Core.Enumerations.ContractChargeType)(_ChargeTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ChargeTypeProperty As PropertyInfo(Of Core.Enumerations.ContractChargeType) = RegisterProperty(Of Core.Enumerations.ContractChargeType)(Function(c) c.ChargeType)


#End Region

#Region "Constructor"

        Private Sub New()
        End Sub

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Friend factory. The reader must already be on the row to load, because Child_Fetch reads
        ''' it without advancing.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As ContractLabourChargeRateDetailInfo
            Return DataPortal.FetchChild(Of ContractLabourChargeRateDetailInfo)(dr)
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Loads this instance with data from the supplied data reader.
        ''' </summary>
        ''' <param name="edr">The data reader to use to initialise this instance.</param>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, CInt(.GetInteger("ContractLabourChargeRateId")))
                LoadProperty(_ContractIdProperty, CInt(.GetInteger("ContractId")))
                ' Only the id is captured here; no labour rate query runs until LabourRate is
                ' read.
                _LabourRateId = (.GetInteger("LabourRateId"))
                LoadProperty(_ChargeTypeProperty, .GetEnum(Of Core.Enumerations.ContractChargeType)("ContractChargeTypeId"))
                LoadProperty(_ChargeRateProperty, .GetDecimal("ChargeRate"))
            End With
        End Sub

#End Region

    End Class

End Namespace
