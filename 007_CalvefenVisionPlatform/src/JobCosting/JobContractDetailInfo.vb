Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common

Namespace JobCosting
    ''' <summary>
    ''' Read-only row of a job's contract, listed by JobContractDetailInfoList.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class JobContractDetailInfo
        Inherits CalvefenReadOnlyBase(Of JobContractDetailInfo)

#Region "Properties"

        ''' <summary>
        ''' Loaded from the JobContractId column in Child_Fetch, not from a column named Id.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The property is private, so the job key stays inside this object and is not exposed to
        ''' callers.
        ''' </summary>
        Private Shared ReadOnly _ServiceItemIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItemId)
        ''' <summary>
        ''' Holds the row's JobId column.
        ''' </summary>
        Private ReadOnly Property ServiceItemId As Integer
            Get
                Return GetProperty(_ServiceItemIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Only the contract key is kept from the row. The details object is looked up in the cache
        ''' on first read and then kept, because the key cannot change afterwards.
        ''' </summary>
        Private _ContractId As Integer
        Private Shared ReadOnly _ContractProperty As PropertyInfo(Of ContractDetailInfo) = RegisterProperty(Of ContractDetailInfo)(Function(c) c.Contract)
        Public ReadOnly Property Contract As ContractDetailInfo
            Get
                ' Child_Fetch never loads this field, so it is missing until the first read. That
                ' read fetches the object by _ContractId and stores it, and later reads skip the
                ' cache lookup.
                If Not FieldManager.FieldExists(_ContractProperty) Then
                    ' Depends on Child_Fetch having set _ContractId already; before that the field
                    ' is still 0 and the lookup would use key 0.
                    LoadProperty(_ContractProperty, DetailInfoCache.GetCache.GetObject(Of ContractDetailInfo)(_ContractId))
                End If
                Return GetProperty(_ContractProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled once from the StartDate column; nothing here checks it against EndDate.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public ReadOnly Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public ReadOnly Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Being private, the constructor makes GetObject and the data portal the only way to build
        ''' an instance.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region "Child Data Portal"

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As JobContractDetailInfo
            ' FetchChild creates the instance and calls Child_Fetch with this reader. The caller
            ' must already have moved the reader onto the row, because Child_Fetch reads the
            ' current row without advancing.
            Return DataPortal.FetchChild(Of JobContractDetailInfo)(dr)
        End Function

        ''' <summary>
        ''' No rules are checked, because this object is read-only.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' LoadProperty sets values without authorization or rule checks, which suits a
                ' fetch.
                LoadProperty(_IdProperty, .GetInteger("JobContractId"))
                LoadProperty(_ServiceItemIdProperty, .GetInteger("JobId"))
                ' Kept in a plain field rather than a registered property, so the Contract field
                ' stays unloaded until it is read.
                _ContractId = .GetInteger("ContractId")
                LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
                LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
            End With
        End Sub

#End Region

    End Class

End Namespace
