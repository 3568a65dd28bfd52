' Holds one read-only contract row of a service model, filled from the data reader row that its
' parent list is positioned on. Child_Fetch copies the id, service model id and months into
' managed properties but keeps the contract id in a plain field. The Contract property later turns
' that id into a ContractDetailInfo taken from the shared DetailInfoCache, the first time it is
' read.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace Service
    ''' <summary>
    ''' Read Only Child Class Service Model Contract
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelContractDetailInfo
        Inherits CalvefenReadOnlyBase(Of ServiceModelContractDetailInfo)

#Region " Business Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Get The Identity
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceModelIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceModelId)
        ''' <summary>
        ''' Service Model Identity
        ''' </summary>
        Private ReadOnly Property ServiceModelId() As Integer
            Get
                Return GetProperty(_ServiceModelIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Contract id from the row. It is kept outside the field manager so that only the lazy
        ''' Contract getter uses it, and it is 0 until Child_Fetch has run.
        ''' </summary>
        Private _ContractId As Integer
        Private Shared ReadOnly _ContractProperty As PropertyInfo(Of Calvefen.Vision.Platform.Common.ContractDetailInfo) = RegisterProperty(Of Calvefen.Vision.Platform.Common.ContractDetailInfo)(Function(c) c.Contract)
        ''' <summary>
        ''' Get Contract DetailInfo
        ''' </summary>
        Public ReadOnly Property Contract() As Calvefen.Vision.Platform.Common.ContractDetailInfo
            Get
                ' The field does not exist until it is loaded, so the cache lookup runs only on
                ' the first read of each object and later reads return the stored value.
                If Not (FieldManager.FieldExists(_ContractProperty)) Then
                    LoadProperty(_ContractProperty, DetailInfoCache.GetCache().GetObject(Of Calvefen.Vision.Platform.Common.ContractDetailInfo)(_ContractId))
                End If
                Return GetProperty(_ContractProperty)
            End Get
        End Property

        Private Shared ReadOnly _MonthsProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Months)
        ''' <summary>
        ''' Number of Months Contracted
        ''' </summary>
        Public ReadOnly Property Months() As Integer
            Get
                Return GetProperty(_MonthsProperty)
            End Get
        End Property


#End Region

#Region " Factory Methods "

        Private Sub New()

        End Sub

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceModelContractDetailInfo
            ' Runs Child_Fetch on a new instance using the reader's current row. The caller must
            ' already have called Read and must not advance the reader until this returns.
            Return DataPortal.FetchChild(Of ServiceModelContractDetailInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(Of Integer)(_IdProperty, .GetInteger("ServiceModelContractId"))
                LoadProperty(Of Integer)(_ServiceModelIdProperty, .GetInteger("ServiceModelId"))
                _ContractId = .GetInteger("ContractId")
                LoadProperty(Of Integer)(_MonthsProperty, .GetInteger("Months"))
            End With
        End Sub

#End Region

    End Class

End Namespace
