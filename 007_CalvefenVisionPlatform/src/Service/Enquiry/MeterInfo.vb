Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Service.Enquiry

    ''' <summary>
    ''' Read-only row for one meter fitted to either a service item or a service model. The
    ''' MeterType passed at fetch decides which id column is read and which fields get filled.
    ''' </summary>
    <Serializable>
    Public Class MeterInfo
        Inherits CalvefenReadOnlyBase(Of MeterInfo)


#Region " Properties "

        Private _Id As Integer

        ''' <summary>
        ''' Overrides the base class's Id. It is filled from ServiceItemMeterId or
        ''' ServiceModelMeterId depending on the MeterTypes value given at fetch, so an item meter
        ''' and a model meter with the same Id are not the same row.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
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


        ''' <summary>
        ''' Filled from the IsActive column. MeterActive below comes from its own MeterActive
        ''' column, and both are read for either meter type, so the two flags can differ.
        ''' </summary>
        Private _Active As Boolean

        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property


        Private _MeterActive As Boolean

        Public ReadOnly Property MeterActive() As Boolean
            Get
                Return _MeterActive
            End Get
        End Property


        ''' <summary>
        ''' Holds the text of the row's MeterType column. It is not the MeterTypes enum passed to
        ''' GetObject; the enum only picks which set of columns is read.
        ''' </summary>
        Private _MeterType As String

        Public ReadOnly Property MeterType() As String
            Get
                Return _MeterType
            End Get
        End Property


        ''' <summary>
        ''' Direction and Usage are read from the MeterDirection and MeterUsage columns, whose names
        ''' differ from these properties.
        ''' </summary>
        Private _Direction As String

        Public ReadOnly Property Direction() As String
            Get
                Return _Direction
            End Get
        End Property


        Private _Usage As String

        Public ReadOnly Property Usage() As String
            Get
                Return _Usage
            End Get
        End Property


        Private _QuantityMeasure As String

        Public ReadOnly Property QuantityMeasure() As String
            Get
                Return _QuantityMeasure
            End Get
        End Property


        ''' <summary>
        ''' Readings, reading dates, initial reading, service start and next due date are only
        ''' loaded for service item meters. For model meters they stay Nothing.
        ''' </summary>
        Private _LastReading As Decimal?

        Public ReadOnly Property LastReading() As Decimal?
            Get
                Return _LastReading
            End Get
        End Property


        Private _LastReadingDate As Date?

        Public ReadOnly Property LastReadingDate() As Date?
            Get
                Return _LastReadingDate
            End Get
        End Property


        Private _LastBillingReading As Decimal?

        Public ReadOnly Property LastBillingReading() As Decimal?
            Get
                Return _LastBillingReading
            End Get
        End Property


        Private _LastBillingReadingDate As Date?

        Public ReadOnly Property LastBillingReadingDate() As Date?
            Get
                Return _LastBillingReadingDate
            End Get
        End Property


        Private _LastServiceReading As Decimal?

        Public ReadOnly Property LastServiceReading() As Decimal?
            Get
                Return _LastServiceReading
            End Get
        End Property


        Private _LastServiceReadingDate As Date?

        Public ReadOnly Property LastServiceReadingDate() As Date?
            Get
                Return _LastServiceReadingDate
            End Get
        End Property


        ''' <summary>
        ''' The four schedule code and description fields are read in both branches of Child_Fetch,
        ''' so unlike the readings they can have values for model meters too.
        ''' </summary>
        Private _ServiceScheduleCode As String

        Public ReadOnly Property ServiceScheduleCode() As String
            Get
                Return _ServiceScheduleCode
            End Get
        End Property


        Private _ServiceScheduleDescription As String

        Public ReadOnly Property ServiceScheduleDescription() As String
            Get
                Return _ServiceScheduleDescription
            End Get
        End Property


        Private _BillingScheduleCode As String

        Public ReadOnly Property BillingScheduleCode() As String
            Get
                Return _BillingScheduleCode
            End Get
        End Property


        Private _BillingScheduleDescription As String

        Public ReadOnly Property BillingScheduleDescription() As String
            Get
                Return _BillingScheduleDescription
            End Get
        End Property

        ''' <summary>
        ''' Filled only in the service item branch from InitialReading and InitialReadingDate. A
        ''' model meter row leaves it Nothing, the default for a nullable field.
        ''' </summary>
        Private _InitialReading As Decimal?

        Public ReadOnly Property InitialReading() As Decimal?
            Get
                Return _InitialReading
            End Get
        End Property

        Private _InitialReadingDate As Date?

        Public ReadOnly Property InitialReadingDate() As Date?
            Get
                Return _InitialReadingDate
            End Get
        End Property


        Private _ServiceStartDate As Date?

        Public ReadOnly Property ServiceStartDate() As Date?
            Get
                Return _ServiceStartDate
            End Get
        End Property


        ''' <summary>
        ''' Unlike the other properties, this one and HasDocument have public setters, so callers
        ''' can change them after the fetch without a reload.
        ''' </summary>
        Private _ServiceNextDueOn As Date?

        Public Property ServiceNextDueOn() As Date?
            Get
                Return _ServiceNextDueOn
            End Get
            Set(value As Date?)
                _ServiceNextDueOn = value
            End Set
        End Property


        ''' <summary>
        ''' Read in both branches of Child_Fetch, so a model meter starts with a value here, unlike
        ''' ServiceNextDueOn, which stays Nothing until a caller sets it.
        ''' </summary>
        Private _HasDocument As Boolean

        Public Property HasDocument() As Boolean
            Get
                Return _HasDocument
            End Get
            Set(value As Boolean)
                _HasDocument = value
            End Set
        End Property

#End Region


        ''' <summary>
        ''' Private so that instances are only built through GetObject and the data portal.
        ''' </summary>
        Private Sub New()

        End Sub


        ''' <summary>
        ''' Reads the reader's current row. The caller must already have called Read and keeps
        ''' ownership of the reader. MeterType must match the procedure that produced the row,
        ''' because the id column names differ.
        ''' </summary>
        Friend Shared Function GetObject(edr As Core.Data.ExtendedSafeDataReader, MeterType As MeterTypes) As MeterInfo
            ' FetchChild builds the instance through the private constructor and calls Child_Fetch
            ' with the same two arguments, so the reader and MeterType reach the fetch unchanged.
            ' A parent fetching a list calls this once per row after each Read.
            Return DataPortal.FetchChild(Of MeterInfo)(edr, MeterType)
        End Function

        ''' <summary>
        ''' Only the two MeterTypes values handled below load anything. For any other value neither
        ''' branch runs and the object keeps its defaults: Id 0, strings Nothing, booleans False and
        ''' nullables Nothing.
        ''' </summary>
        Private Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader, MeterType As MeterTypes)
            ' Every .Get call inside the With reads the reader's current row. Nothing here calls
            ' Read, so the row position is left where the caller put it.
            With edr

                ' Item rows carry ServiceItemMeterId plus the reading and schedule date columns.
                If MeterType = MeterTypes.ServiceItem Then
                    ' Columns are looked up by name, so their order in the result set does not
                    ' matter. Each name used below must be one the producing procedure returns.
                    _Id = .GetInteger("ServiceItemMeterId")
                    _Code = .GetString("Code")
                    _Description = .GetString("Description")
                    _QuantityMeasure = .GetString("QuantityMeasure")
                    _MeterType = .GetString("MeterType")
                    _Usage = .GetString("MeterUsage")
                    _Direction = .GetString("MeterDirection")
                    _Active = .GetBoolean("IsActive")
                    _MeterActive = .GetBoolean("MeterActive")
                    _HasDocument = .GetBoolean("HasDocument")

                    ' Nullable getters, so a meter with no reading yet gives Nothing rather than
                    ' zero.
                    _LastReading = .GetNullableDecimal("LastReading")
                    ' Each reading is paired with its own date column. For example, a meter with a
                    ' last reading of 1250.5 and no billing reading yet gives LastReading 1250.5
                    ' and LastBillingReading Nothing.
                    _LastReadingDate = .GetNullableDateTime("LastReadingDate")
                    _LastBillingReading = .GetNullableDecimal("LastBillingReading")
                    _LastBillingReadingDate = .GetNullableDateTime("LastBillingReadingDate")
                    _LastServiceReading = .GetNullableDecimal("LastServiceReading")
                    _LastServiceReadingDate = .GetNullableDateTime("LastServiceReadingDate")

                    ' Schedule codes and descriptions are read as plain strings, with no nullable
                    ' getter.
                    _ServiceScheduleCode = .GetString("ServiceScheduleCode")
                    _ServiceScheduleDescription = .GetString("BillingScheduleDescription")
                    _BillingScheduleCode = .GetString("BillingScheduleCode")
                    _BillingScheduleDescription = .GetString("BillingScheduleDescription")

                    _InitialReading = .GetNullableDecimal("InitialReading")
                    _InitialReadingDate = .GetNullableDateTime("InitialReadingDate")
                    ' ServiceStartDate and ServiceNextDueOn are loaded only here. For model meters
                    ' both stay Nothing.
                    _ServiceStartDate = .GetNullableDateTime("ServiceStartDate")
                    ' The column is named ServiceNextDueDate but feeds ServiceNextDueOn.
                    _ServiceNextDueOn = .GetNullableDateTime("ServiceNextDueDate")
                ElseIf MeterType = MeterTypes.ServiceModel Then
                    ' For model rows, a row whose ServiceModelMeterId is 42 gives Id 42. All
                    ' reading, initial reading, start and due fields keep Nothing, because this
                    ' branch never assigns them.
                    _Id = .GetInteger("ServiceModelMeterId")
                    _Code = .GetString("Code")
                    _Description = .GetString("Description")
                    _QuantityMeasure = .GetString("QuantityMeasure")
                    _MeterType = .GetString("MeterType")
                    _Usage = .GetString("MeterUsage")
                    _Direction = .GetString("MeterDirection")
                    _Active = .GetBoolean("IsActive")
                    _MeterActive = .GetBoolean("MeterActive")
                    _HasDocument = .GetBoolean("HasDocument")

                    ' Besides the common fields, the schedule codes and descriptions are the only
                    ' extra data read for model meters.
                    _ServiceScheduleCode = .GetString("ServiceScheduleCode")
                    _ServiceScheduleDescription = .GetString("ServiceScheduleDescription")
                    _BillingScheduleCode = .GetString("BillingScheduleCode")
                    _BillingScheduleDescription = .GetString("BillingScheduleDescription")
                End If

            End With
        End Sub


    End Class


End Namespace
