' Holds one contract row for display in a list, filled through the child data portal from a reader
' that ContractInfoList has already positioned on the row. Values live in plain fields rather than
' managed properties. Priority and contract type are flattened into display strings, so the row
' must carry their code and description columns alongside the contract's own.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common


    ''' <summary>
    ''' Read Only Child Object that provides Read Only access to a Contract.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ContractInfo
        Inherits CalvefenReadOnlyBase(Of ContractInfo)

#Region "Properties"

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

        Private _Active As Boolean
        Public ReadOnly Property Active As Boolean
            Get
                Return _Active
            End Get
        End Property

        ''' <summary>
        ''' Display text built in Child_Fetch from the priority code and description, or an empty
        ''' string when the row has no priority.
        ''' </summary>
        Private _Priority As String
        Public ReadOnly Property Priority As String
            Get
                Return _Priority
            End Get
        End Property

        Private _ContractType As String
        Public ReadOnly Property ContractType As String
            Get
                Return _ContractType
            End Get
        End Property

        Private _StartDate As Date?
        Public ReadOnly Property StartDate() As Date?
            Get
                Return _StartDate
            End Get
        End Property

        Private _EndDate As Date?
        Public ReadOnly Property EndDate() As Date?
            Get
                Return _EndDate
            End Get
        End Property

        Private _ReviewDate As Date
        Public ReadOnly Property ReviewDate() As Date
            Get
                Return _ReviewDate
            End Get
        End Property

        Private _UseSpecialPrices As Boolean
        Public ReadOnly Property UseSpecialPrices() As Boolean
            Get
                Return _UseSpecialPrices
            End Get
        End Property

#End Region

#Region "Constructor"

        Private Sub New()


        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly builds items. Child_Fetch reads the reader's
        ''' current row without calling Read, so the caller must advance it first.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As ContractInfo
            Return DataPortal.FetchChild(Of ContractInfo)(dr)
        End Function

#End Region


#Region "Data Access"

        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("ContractId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
                ' A PriorityId of zero or less means no priority and gives an empty string. For
                ' example, PriorityId 3 with code "HIGH" and description "Urgent" gives "HIGH
                ' (Urgent)".
                _Priority = If(.GetInteger("PriorityId") <= 0, String.Empty, String.Format("{0} ({1})", .GetString("PriorityCode"), .GetString("PriorityDescription")))
                ' Same rule for the contract type, using the ContractTypeId, ContractTypeCode and
                ' ContractTypeDescription columns.
                _ContractType = If(.GetInteger("ContractTypeId") <= 0, String.Empty, String.Format("{0} ({1})", .GetString("ContractTypeCode"), .GetString("ContractTypeDescription")))
                _UseSpecialPrices = .GetBoolean("UseSpecialPrices")
                _StartDate = .GetNullableDateTime("StartDate")
                _EndDate = .GetNullableDateTime("EndDate")
                _ReviewDate = .GetDateTime("ReviewDate")
            End With
        End Sub

#End Region


    End Class

End Namespace
