' Read-only view of one fixed asset's settings in one depreciation book, built from a data reader
' row, that answers questions about the asset's postings. Child_Fetch fills the properties and
' keeps the book and method ids in private fields, and DepreciationBook and DepreciationMethod
' turn those ids into objects on first read. Shared functions query [trn].[PostFA] by asset and
' book for existence checks and net value. The instance methods pass this row's FixedAssetId and
' book id to those functions or run their own totals. Two methods call the
' [fa].[calculateFixedAssetBookDepreciation] procedure to work out depreciation at a disposal
' date.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets

  <Serializable()>
  Public NotInheritable Class FixedAssetDepreciationBookDetailInfo
    Inherits CalvefenReadOnlyBase(Of FixedAssetDepreciationBookDetailInfo)


#Region " Static Functions "
    ''' <summary>
    ''' True when [trn].[PostFA] has at least one posting for this asset in this book, of any date
    ''' or posting method. The query selects NULL because only whether a row exists matters. Table
    ''' and column names are fixed strings formatted into the SQL, and the ids travel as parameters.
    ''' </summary>
    Friend Shared Function HasTransactionRecords(ByVal FixedAssetId As Integer, ByVal DepreciationBookId As Integer) As Boolean
      Return ScalarCommand.RecordExists(String.Format("SELECT NULL 
                                                 FROM {0} 
                                                 WHERE {1} = @DepreciationBookId 
                                                    AND {2} = @FixedAssetId",
                                                "[trn].[PostFA]",
                                                "DepreciationBookId",
                                                "FixedAssetId"),
                                        New Dictionary(Of String, Object) From {{"@DepreciationBookId", DepreciationBookId},
                                                                                {"@FixedAssetId", FixedAssetId}})
    End Function

    ''' <summary>
    ''' Same existence check, limited to postings dated strictly after AfterDate. A posting dated
    ''' exactly on AfterDate does not count, unlike HasAutomatedDepreciationRecords, which uses
    ''' &gt;=.
    ''' </summary>
    Friend Shared Function HasTransactionRecords(ByVal FixedAssetId As Integer, ByVal DepreciationBookId As Integer, ByVal AfterDate As DateTime) As Boolean
      Return ScalarCommand.RecordExists(String.Format("SELECT NULL 
                                                 FROM {0} 
                                                 WHERE {1} = @DepreciationBookId 
                                                    AND {2} = @FixedAssetId
                                                    AND {3} > @AfterDate",
                                                "[trn].[PostFA]",
                                                "DepreciationBookId",
                                                "FixedAssetId",
                                                "TransactionDate"),
                                        New Dictionary(Of String, Object) From {{"@DepreciationBookId", DepreciationBookId},
                                                                                {"@FixedAssetId", FixedAssetId},
                                                                                {"@AfterDate", AfterDate}})
    End Function

    ''' <summary>
    ''' Existence check limited to one posting method, such as Acquisition or Disposal. The enum
    ''' value is sent as the parameter for the FixedAssetPostingMethodId column.
    ''' </summary>
    Friend Shared Function HasTransactionRecords(ByVal FixedAssetId As Integer,
                                                 ByVal DepreciationBookId As Integer,
                                                 ByVal PostingMethod As Core.Enumerations.FixedAssetPostingMethod) As Boolean
      Return ScalarCommand.RecordExists(String.Format("SELECT NULL 
                                                 FROM {0} 
                                                 WHERE {1} = @DepreciationBookId 
                                                    AND {2} = @FixedAssetId
                                                    AND {3} = @PostingMethodId",
                                                "[trn].[PostFA]",
                                                "DepreciationBookId",
                                                "FixedAssetId",
                                                "FixedAssetPostingMethodId"),
                                        New Dictionary(Of String, Object) From {{"@DepreciationBookId", DepreciationBookId},
                                                                                {"@FixedAssetId", FixedAssetId},
                                                                                {"@PostingMethodId", PostingMethod}})
    End Function

    ''' <summary>
    ''' Looks only for postings made by a depreciation run: posting method Depreciation together
    ''' with transaction type DepreciationRun, dated on or after DateFrom. A run posted on DateFrom
    ''' itself counts. Depreciation posted under any other transaction type is ignored.
    ''' </summary>
    Friend Shared Function HasAutomatedDepreciationRecords(ByVal FixedAssetId As Integer,
                                                           ByVal DepreciationBookId As Integer,
                                                           ByVal DateFrom As DateTime) As Boolean
      Return ScalarCommand.RecordExists(String.Format("SELECT NULL 
                                                 FROM {0} 
                                                 WHERE {1} = @DepreciationBookId 
                                                    AND {2} = @FixedAssetId
                                                    AND {3} = @PostingMethodId 
                                                    AND {4} = @TransactionTypeId 
                                                    AND {5} >= @DateFrom",
                                                "[trn].[PostFA]",
                                                "DepreciationBookId",
                                                "FixedAssetId",
                                                "FixedAssetPostingMethodId",
                                                "TransactionTypeId",
                                                "TransactionDate"),
                                        New Dictionary(Of String, Object) From {{"@DepreciationBookId", DepreciationBookId},
                                                                                {"@FixedAssetId", FixedAssetId},
                                                                                {"@PostingMethodId", Core.Enumerations.FixedAssetPostingMethod.Depreciation},
                                                                                {"@TransactionTypeId", Core.Enumerations.TransactionType.DepreciationRun},
                                                                                {"@DateFrom", DateFrom}})
    End Function

    ''' <summary>
    ''' Net value is the sum of Debit minus Credit over every posting for the asset in the book. For
    ''' example, a 10,000 debit and 2,500 of credits give 7,500. Note that the book id comes first
    ''' here, the reverse of the HasTransactionRecords overloads. With no matching rows, SQL SUM
    ''' returns NULL rather than zero.
    ''' </summary>
    Friend Shared Function AssetNetValue(ByVal DepreciationBookId As Integer, ByVal FixedAssetId As Integer) As Decimal
      Return ScalarCommand.Execute(Of Decimal)(String.Format("SELECT SUM(Debit-Credit) 
                                                 FROM {0} 
                                                 WHERE {1} = @DepreciationBookId 
                                                    AND {2} = @FixedAssetId",
                                                "[trn].[PostFA]",
                                                "DepreciationBookId",
                                                "FixedAssetId"),
                                    New Dictionary(Of String, Object) From {{"@DepreciationBookId", DepreciationBookId},
                                                                            {"@FixedAssetId", FixedAssetId}})
    End Function
#End Region

#Region " Public Properties "
    ''' <summary>
    ''' Maps to the FixedAssetDepreciationBookId column in Child_Fetch and overrides the base class
    ''' Id.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) =
        RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Kept private; it only keys the posting queries made by the instance methods.
    ''' </summary>
    Private Shared ReadOnly _FixedAssetIdProperty As PropertyInfo(Of Integer) =
        RegisterProperty(Of Integer)(Function(c) c.FixedAssetId)
    Private ReadOnly Property FixedAssetId As Integer
      Get
        Return GetProperty(_FixedAssetIdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Raw book id, filled in Child_Fetch and used both for the lazy DepreciationBook lookup and
    ''' for every [trn].[PostFA] query.
    ''' </summary>
    Private _DepreciationBookId As Integer
    Private Shared ReadOnly _DepreciationBookProperty As PropertyInfo(Of DepreciationBookDetailInfo) =
        RegisterProperty(Of DepreciationBookDetailInfo)(Function(c) c.DepreciationBook)
    Public ReadOnly Property DepreciationBook As DepreciationBookDetailInfo
      Get
        ' The book object is fetched only on the first read. Afterwards the field exists, so later
        ' reads return the stored object without calling GetObject again.
        If Not FieldManager.FieldExists(_DepreciationBookProperty) Then
          LoadProperty(_DepreciationBookProperty, DepreciationBookDetailInfo.GetObject(_DepreciationBookId))
        End If
        Return GetProperty(_DepreciationBookProperty)
      End Get
    End Property

    ''' <summary>
    ''' Raw method id from Child_Fetch. It is resolved into DepreciationMethod only when that
    ''' property is first read.
    ''' </summary>
    Private _DepreciationMethodId As Integer
    Private Shared ReadOnly _DepreciationMethodProperty As PropertyInfo(Of DepreciationMethodDetailInfo) =
        RegisterProperty(Of DepreciationMethodDetailInfo)(Function(c) c.DepreciationMethod)
    Public ReadOnly Property DepreciationMethod As DepreciationMethodDetailInfo
      Get
        ' Same lazy pattern as DepreciationBook: one GetObject call per instance, on first access.
        If Not FieldManager.FieldExists(_DepreciationMethodProperty) Then
          LoadProperty(_DepreciationMethodProperty, DepreciationMethodDetailInfo.GetObject(_DepreciationMethodId))
        End If
        Return GetProperty(_DepreciationMethodProperty)
      End Get
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) =
        RegisterProperty(Of DateTime)(Function(c) c.StartDate)
    Public ReadOnly Property StartDate As DateTime
      Get
        Return GetProperty(_StartDateProperty)
      End Get
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) =
        RegisterProperty(Of DateTime)(Function(c) c.EndDate)
    Public ReadOnly Property EndDate As DateTime
      Get
        Return GetProperty(_EndDateProperty)
      End Get
    End Property

    ''' <summary>
    ''' Nullable because the reader column may hold no date; Child_Fetch reads it with
    ''' GetNullableDateTime.
    ''' </summary>
    Private Shared ReadOnly _AcquisitionDateProperty As PropertyInfo(Of Date?) =
        RegisterProperty(Of Date?)(Function(c) c.AcquisitionDate)
    Public ReadOnly Property AcquisitionDate As Date?
      Get
        Return GetProperty(_AcquisitionDateProperty)
      End Get
    End Property

    Private Shared ReadOnly _DisposalDateProperty As PropertyInfo(Of Date?) =
       RegisterProperty(Of Date?)(Function(c) c.DisposalDate)
    Public ReadOnly Property DisposalDate As Date?
      Get
        Return GetProperty(_DisposalDateProperty)
      End Get
    End Property

    Private Shared ReadOnly _NumberOfYearsProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.NumberOfYears)
    Public ReadOnly Property NumberOfYears As Decimal
      Get
        Return GetProperty(_NumberOfYearsProperty)
      End Get
    End Property

    Private Shared ReadOnly _NumberOfMonthsProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.NumberOfMonths)
    Public ReadOnly Property NumberOfMonths As Decimal
      Get
        Return GetProperty(_NumberOfMonthsProperty)
      End Get
    End Property

    Private Shared ReadOnly _NumberOfDaysProperty As PropertyInfo(Of Integer) =
        RegisterProperty(Of Integer)(Function(c) c.NumberOfDays)
    Public ReadOnly Property NumberOfDays As Integer
      Get
        Return GetProperty(_NumberOfDaysProperty)
      End Get
    End Property

    Private Shared ReadOnly _DepreciationPercentageProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.DepreciationPercentage)
    Public ReadOnly Property DepreciationPercentage As Decimal
      Get
        Return GetProperty(_DepreciationPercentageProperty)
      End Get
    End Property

    Private Shared ReadOnly _TotalUnitsProperty As PropertyInfo(Of Integer) =
        RegisterProperty(Of Integer)(Function(c) c.TotalUnits)
    Public ReadOnly Property TotalUnits As Integer
      Get
        Return GetProperty(_TotalUnitsProperty)
      End Get
    End Property

    Private Shared ReadOnly _SalvageValueProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.SalvageValue)
    Public ReadOnly Property SalvageValue As Decimal
      Get
        Return GetProperty(_SalvageValueProperty)
      End Get
    End Property

    ''' <summary>
    ''' Loaded from the FinalRoundingAmount column.
    ''' </summary>
    Private Shared ReadOnly _FinalDepreciationRoundingAmountProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.FinalDepreciationRoundingAmount)
    Public ReadOnly Property FinalDepreciationRoundingAmount As Decimal
      Get
        Return GetProperty(_FinalDepreciationRoundingAmountProperty)
      End Get
    End Property

    Private Shared ReadOnly _FrequencyProperty As PropertyInfo(Of Core.Enumerations.DepreciationFrequency) =
        RegisterProperty(Of Core.Enumerations.DepreciationFrequency)(Function(c) c.Frequency)
    Public ReadOnly Property Frequency As Core.Enumerations.DepreciationFrequency
      Get
        Return GetProperty(_FrequencyProperty)
      End Get
    End Property

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Static locals in an instance method belong to this instance. Only a True answer is kept:
    ''' once postings are found, later calls skip the query. A False answer is queried again on
    ''' every call, so postings added later are still seen.
    ''' </summary>
    Friend Function HasTransactionRecords() As Boolean
      Static a_Result As Boolean = False
      If Not a_Result Then
        a_Result = HasTransactionRecords(FixedAssetId, _DepreciationBookId)
      End If
      Return a_Result
    End Function

    ''' <summary>
    ''' Not cached, unlike the parameterless overload, so each call queries the database.
    ''' </summary>
    Friend Function HasTransactionRecords(ByVal PostingMethod As Core.Enumerations.FixedAssetPostingMethod) As Boolean
      Return HasTransactionRecords(FixedAssetId, _DepreciationBookId, PostingMethod)
    End Function

    ''' <summary>
    ''' Forwards to the shared overload, so the comparison is strictly after AfterDate.
    ''' </summary>
    Friend Function HasTransactionRecordsAfterDate(ByVal AfterDate As DateTime) As Boolean
      Return HasTransactionRecords(FixedAssetId, _DepreciationBookId, AfterDate)
    End Function

    Friend Function HasAutomatedDepreciationRecords(ByVal DateFrom As DateTime) As Boolean
      Return HasAutomatedDepreciationRecords(FixedAssetId, _DepreciationBookId, DateFrom)
    End Function

    ''' <summary>
    ''' True once an Acquisition posting exists for this asset and book. Like HasTransactionRecords,
    ''' only a True result is cached per instance.
    ''' </summary>
    Friend Function IsAcquired() As Boolean
      Static a_Result As Boolean = False
      If Not a_Result Then
        a_Result = HasTransactionRecords(Core.Enumerations.FixedAssetPostingMethod.Acquisition)
      End If
      Return a_Result
    End Function

    ''' <summary>
    ''' True once a Disposal posting exists. A False result is re-queried on each call, and a True
    ''' result is kept for the life of the instance.
    ''' </summary>
    Friend Function IsDisposed() As Boolean
      Static a_Result As Boolean = False
      If Not a_Result Then
        a_Result = HasTransactionRecords(Core.Enumerations.FixedAssetPostingMethod.Disposal)
      End If
      Return a_Result
    End Function

    ''' <summary>
    ''' Depreciation may take the book value down to salvage but not below it. For example, a net
    ''' value of 10,000 with SalvageValue 1,000 allows 9,000. A net value already below salvage
    ''' gives a negative result.
    ''' </summary>
    Friend Function MaximumDepreciationAllowed() As Decimal
      Return AssetNetValue() - SalvageValue
    End Function

    ''' <summary>
    ''' Thin wrapper that supplies this row's ids in the shared function's order, book id first.
    ''' </summary>
    Friend Function AssetNetValue() As Decimal
      Return AssetNetValue(_DepreciationBookId, FixedAssetId)
    End Function

    ''' <summary>
    ''' Sums Credit minus Debit, so depreciation credited against the asset comes out positive. For
    ''' example, depreciation credits of 300 and 200 with no debits give 500. Only postings with the
    ''' Depreciation method are included.
    ''' </summary>
    Friend Function AccumulatedDepreciation() As Decimal
      Return ScalarCommand.Execute(Of Decimal)(String.Format("SELECT SUM(Credit-Debit) 
                                                 FROM {0} 
                                                 WHERE {1} = @DepreciationBookId 
                                                    AND {2} = @FixedAssetId
                                                    AND {3} = @PostingMethodId",
                                                "[trn].[PostFA]",
                                                "DepreciationBookId",
                                                "FixedAssetId",
                                                "FixedAssetPostingMethodId"),
                                    New Dictionary(Of String, Object) From {{"@DepreciationBookId", _DepreciationBookId},
                                                                            {"@FixedAssetId", FixedAssetId},
                                                                            {"@PostingMethodId", Core.Enumerations.FixedAssetPostingMethod.Depreciation}})
    End Function

    ''' <summary>
    ''' Cost here combines Acquisition, Appreciation and WriteDown postings as Debit minus Credit.
    ''' For example, a 10,000 acquisition debit and a 1,500 credit under a write-down posting give
    ''' 8,500. Depreciation and disposal postings are left out.
    ''' </summary>
    Friend Function AcquisitionCost() As Decimal
      Return ScalarCommand.Execute(Of Decimal)(String.Format("SELECT SUM(Debit-Credit) 
                                                 FROM {0} 
                                                 WHERE {1} = @DepreciationBookId 
                                                    AND {2} = @FixedAssetId
                                                    AND {3} IN (@PostingMethod1Id, @PostingMethod2Id, @PostingMethod3Id)",
                                                "[trn].[PostFA]",
                                                "DepreciationBookId",
                                                "FixedAssetId",
                                                "FixedAssetPostingMethodId"),
                                    New Dictionary(Of String, Object) From {{"@DepreciationBookId", _DepreciationBookId},
                                                                            {"@FixedAssetId", FixedAssetId},
                                                                            {"@PostingMethod1Id", Core.Enumerations.FixedAssetPostingMethod.Acquisition},
                                                                            {"@PostingMethod2Id", Core.Enumerations.FixedAssetPostingMethod.Appreciation},
                                                                            {"@PostingMethod3Id", Core.Enumerations.FixedAssetPostingMethod.WriteDown}})
    End Function

    Friend Function DepreciationOnDisposal(ByVal TransactionDate As Date) As Decimal
      Dim l_Result As Decimal = Nothing
      ' Both the connection manager and the command are disposed when the Using blocks end,
      ' whether the read succeeds or throws.
      Using a_ConnectionMngr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using a_Command As SqlClient.SqlCommand = a_ConnectionMngr.Connection.CreateCommand
          With a_Command
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[fa].[calculateFixedAssetBookDepreciation]"
            .Parameters.AddWithValue("@DepreciationBookId", _DepreciationBookId)
            .Parameters.AddWithValue("@DepreciationTo", TransactionDate)
            .Parameters.AddWithValue("@FixedAssetId", FixedAssetId)
            .Parameters.AddWithValue("@IsPartial", True)
            Using a_SDR As New ExtendedSafeDataReader(.ExecuteReader)
              Do While a_SDR.Read
                l_Result += a_SDR.GetDecimal("DepreciationAmount")
              Loop
            End Using
          End With
        End Using
      End Using
      ' The total of the partial depreciation rows is returned for use at disposal.
      Return l_Result
    End Function

    ''' <summary>
    ''' Latest posting date for this asset and book across all posting methods. With no postings,
    ''' SQL MAX returns NULL.
    ''' </summary>
    Friend Function LastTransactionDate() As DateTime
      Return ScalarCommand.Execute(Of DateTime)(String.Format("SELECT MAX(TransactionDate) 
                                                 FROM {0} 
                                                 WHERE {1} = @DepreciationBookId 
                                                    AND {2} = @FixedAssetId",
                                                "[trn].[PostFA]",
                                                "DepreciationBookId",
                                                "FixedAssetId"),
                                    New Dictionary(Of String, Object) From {{"@DepreciationBookId", _DepreciationBookId},
                                                                            {"@FixedAssetId", FixedAssetId}})
    End Function

    Friend Function StandardDepreciationRequiredOnDisposal(ByVal TransactionDate As Date) As Boolean
      Dim l_Result As Boolean
      Using a_ConnectionMngr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using a_Command As SqlClient.SqlCommand = a_ConnectionMngr.Connection.CreateCommand
          With a_Command
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[fa].[calculateFixedAssetBookDepreciation]"
            .Parameters.AddWithValue("@DepreciationBookId", _DepreciationBookId)
            .Parameters.AddWithValue("@DepreciationTo", TransactionDate)
            .Parameters.AddWithValue("@FixedAssetId", FixedAssetId)
            Using a_SDR As New ExtendedSafeDataReader(.ExecuteReader)
              ' Read returns True when the first row exists, so the answer is yes whenever the
              ' procedure yields any row.
              l_Result = a_SDR.Read
            End Using
          End With
        End Using
      End Using
      Return l_Result
    End Function
#End Region

#Region " Constructors "
    ''' <summary>
    ''' The constructor is private, so instances come only from GetObject through the data portal.
    ''' </summary>
    Private Sub New()
      'Prevent direct access
    End Sub

    ''' <summary>
    ''' The data portal creates the child object and passes the reader to Child_Fetch. The caller
    ''' must already have the reader positioned on the row to load.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As FixedAssetDepreciationBookDetailInfo
      Return DataPortal.FetchChild(Of FixedAssetDepreciationBookDetailInfo)(dr)
    End Function

    ''' <summary>
    ''' Copies one reader row into the object. The book and method ids go into plain fields rather
    ''' than properties so their objects load lazily. Several column names differ from the property
    ''' names, such as DepreciationStartDate for StartDate and FinalRoundingAmount for
    ''' FinalDepreciationRoundingAmount.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        LoadProperty(_IdProperty, .GetInteger("FixedAssetDepreciationBookId"))
        LoadProperty(_FixedAssetIdProperty, .GetInteger("FixedAssetId"))
        _DepreciationBookId = .GetInteger("DepreciationBookId")
        _DepreciationMethodId = .GetInteger("DepreciationMethodId")
        LoadProperty(_StartDateProperty, .GetDateTime("DepreciationStartDate"))
        LoadProperty(_EndDateProperty, .GetDateTime("DepreciationEndDate"))
        LoadProperty(_AcquisitionDateProperty, .GetNullableDateTime("AcquisitionDate"))
        LoadProperty(_DisposalDateProperty, .GetNullableDateTime("DisposalDate"))
        LoadProperty(_NumberOfYearsProperty, .GetDecimal("DepreciationYears"))
        LoadProperty(_NumberOfMonthsProperty, .GetDecimal("DepreciationMonths"))
        LoadProperty(_NumberOfDaysProperty, .GetDecimal("DepreciationDays"))
        LoadProperty(_DepreciationPercentageProperty, .GetDecimal("DepreciationPercentage"))
        LoadProperty(_TotalUnitsProperty, .GetInteger("TotalUnits"))
        LoadProperty(_SalvageValueProperty, .GetDecimal("SalvageValue"))
        LoadProperty(_FinalDepreciationRoundingAmountProperty, .GetDecimal("FinalRoundingAmount"))
        ' The frequency is stored by id and converted to the DepreciationFrequency enum as it is
        ' read.
        LoadProperty(_FrequencyProperty, .GetEnum(Of Core.Enumerations.DepreciationFrequency)("DepreciationFrequencyId"))
      End With
    End Sub
#End Region

  End Class

End Namespace
