' Loads one contract row from [cm].[Contract], either by id or by a code that is first resolved to
' an id, and exposes its columns as read-only CSLA managed properties. DataPortal_Fetch fills the
' scalar properties directly. It keeps the priority and contract type ids in plain fields.
' Priority, ContractType, LabourChargeRates and ProductChargeRates fetch their related objects on
' first access and then reuse them from the field manager. IsValid records whether the fetch found
' a row, because the factories hand back an instance even when none matched.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Namespace Common

    ''' <summary>
    ''' Read Only Child Object that provides Read Only access to a Contract.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ContractDetailInfo
        Inherits CalvefenReadOnlyBase(Of ContractDetailInfo)

#Region "Properties"

        ''' <summary>
        ''' Read from the managed field that DataPortal_Fetch fills; it keeps the Integer default of
        ''' 0 when no row matched.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(Of Integer)(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' The lambda ties this PropertyInfo to the Id property, and GetProperty and LoadProperty
        ''' both use it as the field key.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(Of String)(_CodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Code)

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(Of String)(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Description)

        Public ReadOnly Property Details() As String
            Get
                Return GetProperty(Of String)(_DetailsProperty)
            End Get
        End Property
        Private Shared ReadOnly _DetailsProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Details)

        ''' <summary>
        ''' Nullable because the fetch reads StartDate with GetNullableDateTime, so a database null
        ''' comes through as Nothing.
        ''' </summary>
        Public ReadOnly Property StartDate() As Date?
            Get
                Return GetProperty(Of Date?)(_StartDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date?) = _
        RegisterProperty(Of Date?)(Function(c) c.StartDate)


        Public ReadOnly Property EndDate() As Date?
            Get
                Return GetProperty(Of Date?)(_EndDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date?) = _
        RegisterProperty(Of Date?)(Function(c) c.EndDate)

        ''' <summary>
        ''' Unlike the start and end dates, ReviewDate is read with GetDateTime and is never
        ''' Nothing.
        ''' </summary>
        Public ReadOnly Property ReviewDate() As Date
            Get
                Return GetProperty(Of Date)(_ReviewDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _ReviewDateProperty As PropertyInfo(Of Date) = _
        RegisterProperty(Of Date)(Function(c) c.ReviewDate)

        Public ReadOnly Property UseSpecialPrices As Boolean
            Get
                Return GetProperty(Of Boolean)(_UseSpecialPricesProperty)
            End Get
        End Property
        Private Shared ReadOnly _UseSpecialPricesProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.UseSpecialPrices)

        ''' <summary>
        ''' Holds the PriorityId column captured during the fetch. It is not exposed and is used
        ''' only to load Priority on demand.
        ''' </summary>
        Private _PriorityId As Integer
        Public ReadOnly Property Priority() As PriorityDetailInfo
            Get
                ' The first read finds no field and fetches PriorityDetailInfo by the stored id.
                ' Later reads return that same object, so later database changes are not seen by
                ' this instance.
                If Not FieldManager.FieldExists(_PriorityProperty) Then
                    LoadProperty(_PriorityProperty, PriorityDetailInfo.GetObject(_PriorityId))
                End If
                Return GetProperty(Of PriorityDetailInfo)(_PriorityProperty)
            End Get
        End Property
        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of PriorityDetailInfo) = _
        RegisterProperty(Of PriorityDetailInfo)(Function(c) c.Priority)

        ''' <summary>
        ''' Holds the ContractTypeId column from the fetch, used only when ContractType is first
        ''' read.
        ''' </summary>
        Private _ContractTypeId As Integer
        Public ReadOnly Property ContractType() As ContractTypeDetailInfo
            Get
                ' Same on-demand pattern as Priority, keyed by _ContractTypeId.
                If Not FieldManager.FieldExists(_ContractTypeProperty) Then
                    LoadProperty(_ContractTypeProperty, ContractTypeDetailInfo.GetObject(_ContractTypeId))
                End If
                Return GetProperty(Of ContractTypeDetailInfo)(_ContractTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ContractTypeProperty As PropertyInfo(Of ContractTypeDetailInfo) = _
        RegisterProperty(Of ContractTypeDetailInfo)(Function(c) c.ContractType)

        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(Of Boolean)(_ActiveProperty)
            End Get
        End Property
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.Active)

        Public ReadOnly Property LabourChargeRates As ContractLabourChargeRateDetailInfoList
            Get
                ' The charge-rate lists are keyed by this contract's own Id rather than a stored
                ' foreign key, so on an instance whose fetch found no row they are requested for
                ' Id 0.
                If Not FieldManager.FieldExists(_LabourChargeRatesProperty) Then
                    LoadProperty(_LabourChargeRatesProperty, ContractLabourChargeRateDetailInfoList.GetList(Id))
                End If

                Return GetProperty(Of ContractLabourChargeRateDetailInfoList)(_LabourChargeRatesProperty)
            End Get
        End Property
        Private Shared ReadOnly _LabourChargeRatesProperty As PropertyInfo(Of ContractLabourChargeRateDetailInfoList) = RegisterProperty(Of ContractLabourChargeRateDetailInfoList)(Function(c) c.LabourChargeRates)

        Public ReadOnly Property ProductChargeRates As ContractProductChargeRateDetailInfoList
            Get
                ' Loaded on first access like LabourChargeRates, then kept for the life of the
                ' instance.
                If Not FieldManager.FieldExists(_ProductChargeRatesProperty) Then
                    LoadProperty(_ProductChargeRatesProperty, ContractProductChargeRateDetailInfoList.GetList(Id))
                End If

                Return GetProperty(Of ContractProductChargeRateDetailInfoList)(_ProductChargeRatesProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProductChargeRatesProperty As PropertyInfo(Of ContractProductChargeRateDetailInfoList) = RegisterProperty(Of ContractProductChargeRateDetailInfoList)(Function(c) c.ProductChargeRates)

        ''' <summary>
        ''' True only after DataPortal_Fetch read a row. When False, every other property holds its
        ''' type default.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property


#End Region

#Region "Constructor"

        ''' <summary>
        ''' A plain field rather than a managed property, set in one place only: DataPortal_Fetch.
        ''' </summary>
        Private _isValid As Boolean = False

        ''' <summary>
        ''' A private constructor means instances only come from the DataPortal factories below.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' The id travels inside the SingleCriteria and reaches DataPortal_Fetch as criteria.Value.
        ''' </summary>
        Public Shared Function GetObject(Id As Integer) As ContractDetailInfo
            Return DataPortal.Fetch(Of ContractDetailInfo)(New SingleCriteria(Of ContractDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Resolves the code to a ContractId with a parameterised scalar query, then delegates to
        ''' the id overload. When no contract has the code, GetValueOrDefault turns the null result
        ''' into 0. The fetch then runs for id 0, and IsValid is False unless a row with ContractId
        ''' 0 exists.
        ''' </summary>
        Public Shared Function GetObject(code As String) As ContractDetailInfo
            Return ContractDetailInfo.GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                                                    "ContractId",
                                                    "[cm].[Contract]",
                                                    "Code"),
                                                    "@Code", code).GetValueOrDefault())
        End Function

#End Region

#Region "Data Access"

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of ContractDetailInfo, Integer))

            ' Uses the Platform connection. The nested Using blocks dispose the reader, command
            ' and context in reverse order even if reading throws.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = ctx.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    ' Table and column names are fixed literals formatted into the SQL; the
                    ' caller's id goes in only as the @Id parameter.
                    cm.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id",
                              "[cm].[Contract]",
                              "ContractId")

                    cm.Parameters.AddWithValue("@Id", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        With dr
                            ' Only the first row returned is read; if nothing matches, no property
                            ' is loaded and _isValid stays False.
                            If .Read Then

                                _isValid = True

                                LoadProperty(_IdProperty, CInt(.GetInteger("ContractId")))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_StartDateProperty, .GetNullableDateTime("StartDate"))
                                LoadProperty(_EndDateProperty, .GetNullableDateTime("EndDate"))
                                LoadProperty(_ReviewDateProperty, .GetDateTime("ReviewDate"))
                                LoadProperty(_DetailsProperty, .GetString("Details"))
                                ' The two foreign-key ids go into plain fields instead of managed
                                ' properties; Priority and ContractType read them when first
                                ' accessed.
                                _PriorityId = (.GetInteger("PriorityId"))
                                _ContractTypeId = (.GetInteger("ContractTypeId"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_UseSpecialPricesProperty, .GetBoolean("UseSpecialPrices"))
                            End If
                        End With
                    End Using

                End Using
            End Using

        End Sub

#End Region

    End Class

End Namespace
