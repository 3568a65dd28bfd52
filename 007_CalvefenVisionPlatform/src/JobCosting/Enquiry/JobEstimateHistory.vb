' Loads posted job estimates for one job over a date range, as a read-only list of estimate
' headers and a read-only list of estimate lines. JobEstimateHistory is fetched by job id and sets
' a default date range. Its HeaderList and LineList properties each call their list's GetList only
' when first read, passing the history's Id, StartDate and EndDate. InvalidateData clears both
' lists so that the next read fetches them again. Each list's DataPortal_Fetch runs a
' parameterised query against the expanded views, keeping only rows with IsPosted = 1, and passes
' the reader on each row to the item's GetObject with TransactionType.JobEstimate.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Documents

Namespace JobCosting.Enquiry

#Region "Job Estimate Header Info"

    ''' <summary>
    ''' Represents a read only object containing merged header details for all job estimates in a particular time frame.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class JobEstimateHeaderInfo
        Inherits JobTransactionHeaderInfo(Of JobEstimateHeaderInfo)

#Region "Constructor"

        ''' <summary>
        ''' Private so callers cannot build a header with New; headers are produced while a
        ''' JobEstimateHeaderInfoList loads.
        ''' </summary>
        Private Sub New()
            'Prevent direct creation
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Fills one header from the row the reader is already on, since the list's loop has called
        ''' Read. The transaction type comes from the caller, not from a column.
        ''' </summary>
        Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader, JobTransactionType As TransactionType)
            LoadProperty(_TransactionTypeProperty, JobTransactionType)
            With edr
                ' The estimate-specific columns JobEstimateId and JobEstimateNumber are mapped
                ' onto the shared Id and JobTransactionNumber properties of the base header type.
                LoadProperty(_IdProperty, .GetInteger("JobEstimateId"))
                LoadProperty(_JobTransactionNumberProperty, .GetString("JobEstimateNumber"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_IsPostedProperty, .GetBoolean("IsPosted"))
                LoadProperty(_TotalCostProperty, .GetDecimal("TotalCost"))
                ' Only TotalOutstanding is rounded, to the decimal places of the current currency
                ' and away from zero. With 2 decimals, 10.125 becomes 10.13 and -10.125 becomes
                ' -10.13. TotalCost and TotalCharge are kept exactly as read.
                LoadProperty(_TotalOutstandingProperty, Decimal.Round(.GetDecimal("TotalOutstanding"), UserDefaultManager.GetManager().CM.Currency.Decimals, MidpointRounding.AwayFromZero))
                LoadProperty(_TotalChargeProperty, .GetDecimal("TotalCharge"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectNameProperty, .GetString("ProjectName"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                ' The status is stored as the raw integer id from the row, not converted to an
                ' enum.
                LoadProperty(_JobEstimateStatus, .GetInteger("JobEstimateStatusId"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With
        End Sub

#End Region


    End Class

    ''' <summary>
    ''' Represents a readonly list of Job estimate details for those estimates within
    ''' a particular date range.
    ''' </summary>
    <Serializable()> _
    Public Class JobEstimateHeaderInfoList
        Inherits CalvefenReadOnlyListBase(Of JobEstimateHeaderInfoList, JobEstimateHeaderInfo)

#Region "Constructor"

        ''' <summary>
        ''' Private so the list is only obtained through GetList and the data portal.
        ''' </summary>
        Private Sub New()
            'prevent direct creation
        End Sub

#End Region

#Region "Factory Method"

        ''' <summary>
        ''' Retrieves a readonly list of job estimate details for those estimates matching the specified criteria.
        ''' </summary>
        ''' <param name="JobId">Specifies the job.</param>
        ''' <param name="StartDate">Specifies the inclusive start date</param>
        ''' <param name="Enddate">Specifies the inclusive enddate</param>
        ''' <returns>A read only list of job estimate summaries.</returns>
        Friend Shared Function GetList(ByVal JobId As Integer, ByVal StartDate As Date, ByVal Enddate As Date) As JobEstimateHeaderInfoList
            ' Friend, so code outside the assembly reaches this list through
            ' JobEstimateHistory.HeaderList. The query compares both dates with >= and <=, so both
            ' bounds are inclusive.
            Return DataPortal.Fetch(Of JobEstimateHeaderInfoList)(New JobTransactionViewCriteria(JobId, StartDate, Enddate))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Runs through the data portal with the criteria that GetList built. If no rows match, the
        ''' list is left empty.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As JobTransactionViewCriteria)
            ' A loaded list is read-only, so the flag is cleared to let Add work. List-changed
            ' events are switched off so bound controls are not notified once per row. Both
            ' settings are restored after loading.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' Opens the company's Platform connection through the connection manager; the Using
            ' blocks dispose the command, reader and manager in reverse order.
            Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    ' The view and column names are fixed literals formatted into the text. Only
                    ' the job id and the two dates go in as parameters. There is no ORDER BY, so
                    ' items appear in the order the server returns the rows.
                    cm.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @JobId AND {2} >= @StartDate AND {3} <= @EndDate AND {4} = 1", _
                                                   "[jc].[JobEstimateExpanded]", "JobId", "TransactionDate", "TransactionDate", "IsPosted")
                    cm.Parameters.AddWithValue("@JobId", criteria.JobId)
                    cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    ' Each row read becomes one header item.
                    Using edr As New ExtendedSafeDataReader(cm.ExecuteReader())
                        While edr.Read()
                            Me.Add(JobEstimateHeaderInfo.GetObject(edr, TransactionType.JobEstimate))
                        End While
                    End Using
                End Using
            End Using

            ' Restores the read-only state and change notification that were suspended at the
            ' start of the fetch.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region


    End Class

    ''' <summary>
    ''' Represents the job estimate history object complete with contained 
    ''' lists of estimate headers and estimate lines.
    ''' </summary>
    <Serializable()> _
    Public Class JobEstimateHistory
        Inherits JobTransactionHistory(Of JobEstimateHistory)

#Region "Business Properties and Methods"

        ''' <summary>
        ''' Backing field for the header list. It stays unset until HeaderList is first read.
        ''' </summary>
        Private Shared ReadOnly _HeaderListProperty As Csla.PropertyInfo(Of JobEstimateHeaderInfoList) = RegisterProperty(Of JobEstimateHeaderInfoList)(GetType(JobEstimateHistory), New Csla.PropertyInfo(Of JobEstimateHeaderInfoList)("HeaderList"))
        ''' <summary>
        ''' Returns the collection of estimate headers.
        ''' </summary>
        Public ReadOnly Property HeaderList() As JobEstimateHeaderInfoList
            Get
                ' Fetches when the field has never been loaded or InvalidateData has set it to
                ' Nothing. Later reads reuse the cached list, so a new Id or date range has no
                ' effect until InvalidateData runs.
                If Not FieldManager.FieldExists(_HeaderListProperty) OrElse ReadProperty(_HeaderListProperty) Is Nothing Then
                    ' LoadProperty stores the list without running rules or change notification.
                    ' The fetch uses the history's current Id, StartDate and EndDate.
                    LoadProperty(_HeaderListProperty, JobEstimateHeaderInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_HeaderListProperty)
            End Get
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of JobEstimateLineInfoList) = RegisterProperty(Of JobEstimateLineInfoList)(GetType(JobEstimateHistory), New Csla.PropertyInfo(Of JobEstimateLineInfoList)("LineList"))
        ''' <summary>
        ''' Returns the collection of source lines for this job.
        ''' </summary>
        Public ReadOnly Property LineList() As JobEstimateLineInfoList
            Get
                ' Same lazy pattern as HeaderList. The two lists load independently, so one can be
                ' cached while the other is not, and each fetch opens its own connection.
                If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, JobEstimateLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region "Base Overrides"

        ''' <summary>
        ''' Only clears both lists. Nothing is fetched here; the next read of HeaderList or LineList
        ''' queries the database again.
        ''' </summary>
        Public Overrides Sub InvalidateData()
            LoadProperty(_HeaderListProperty, Nothing)
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Private so the history is created only through the data portal.
        ''' </summary>
        Private Sub New()
            'prevent direct creation
        End Sub

#End Region

#Region "Data Acces"

        ''' <summary>
        ''' Takes only the job id. Neither list is fetched here; each loads on its first read.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As Csla.SingleCriteria(Of JobEstimateHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            ' Defaults the range to LastMonth, then runs the validation rules attached to that
            ' property so they see the new value.
            LoadProperty(_DateRangeProperty, Core.Enumerations.DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty)
        End Sub

#End Region


    End Class

#End Region

#Region "Job Estimate Line Info "

    ''' <summary>
    ''' Represents a read only object containing detailed line information.
    ''' </summary>
    <Serializable()> _
    Public Class JobEstimateLineInfo
        Inherits JobTransactionLineInfo(Of JobEstimateLineInfo)

#Region "Constructor"

        ''' <summary>
        ''' Private so lines are produced only while a JobEstimateLineInfoList loads.
        ''' </summary>
        Private Sub New()
            'Prevent Direct Creation
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Fills one line from the current row of the joined line and header query; the caller has
        ''' already called Read.
        ''' </summary>
        Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader, JobTransactionType As TransactionType)
            LoadProperty(_TransactionTypeProperty, JobTransactionType)

            LoadProperty(_IdProperty, edr.GetInteger("JobEstimateLineId"))
            ' The line type decides which group of columns supplies the account id, code and
            ' description below. A line type not matched by any Case leaves those properties and
            ' ObjectType unset.
            LoadProperty(_AccountTypeProperty, edr.GetEnum(Of JobLineType)("JobLineTypeId"))
            Select Case AccountType
                ' GL and CB lines both take their values from the account columns and are marked
                ' as Account objects.
                Case JobLineType.GL, JobLineType.CB
                    LoadProperty(_AccountProperty, edr.GetInteger("AccountId"))
                    LoadProperty(_AccountCodeProperty, edr.GetString("AccountCode"))
                    LoadProperty(_AccountDescriptionProperty, edr.GetString("AccountDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Account)

                Case JobLineType.IC
                    LoadProperty(_AccountProperty, edr.GetInteger("ProductId"))
                    LoadProperty(_AccountCodeProperty, edr.GetString("ProductCode"))
                    LoadProperty(_AccountDescriptionProperty, edr.GetString("ProductDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Product)

                Case JobLineType.LB
                    LoadProperty(_AccountProperty, edr.GetInteger("StaffId"))
                    LoadProperty(_AccountCodeProperty, edr.GetString("StaffCode"))
                    ' Staff lines build the description from first and last name joined by a
                    ' space, so "A" and "B" give "A B". They have no object type, so ObjectType is
                    ' None.
                    LoadProperty(_AccountDescriptionProperty, String.Format("{0} {1}", edr.GetString("StaffFirstName"), edr.GetString("StaffLastName")))
                    LoadProperty(_ObjectTypeProperty, ObjectType.None)

                Case JobLineType.CR
                    LoadProperty(_AccountProperty, edr.GetInteger("SupplierId"))
                    LoadProperty(_AccountCodeProperty, edr.GetString("SupplierCode"))
                    LoadProperty(_AccountDescriptionProperty, edr.GetString("SupplierName"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Supplier)

            End Select
            LoadProperty(_LineNoProperty, edr.GetInteger("LineNo"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_LocationIdProperty, edr.GetInteger("LocationId"))
            LoadProperty(_LocationCodeProperty, edr.GetString("LocationCode"))
            LoadProperty(_LocationDescriptionProperty, edr.GetString("LocationDescription"))
            LoadProperty(_UnitOfMeasureIdProperty, edr.GetInteger("UnitOfMeasureId"))
            LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))
            LoadProperty(_StageIdProperty, edr.GetInteger("StageId"))
            LoadProperty(_StageCodeProperty, edr.GetString("StageCode"))
            LoadProperty(_StageDescriptionProperty, edr.GetString("StageDescription"))
            LoadProperty(_CostCentreIdProperty, edr.GetInteger("CostCentreId"))
            LoadProperty(_CostCentreCodeProperty, edr.GetString("CostCentreCode"))
            LoadProperty(_CostCentreDescriptionProperty, edr.GetString("CostCentreDescription"))
            LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
            LoadProperty(_UnitCostProperty, edr.GetDecimal("UnitCost"))
            LoadProperty(_CostProperty, edr.GetDecimal("Cost"))
            LoadProperty(_UnitChargeProperty, edr.GetDecimal("UnitCharge"))
            LoadProperty(_ChargeProperty, edr.GetDecimal("Charge"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
            LoadProperty(_GroupReferenceProperty, edr.GetString("GroupReference"))
            LoadProperty(_LineReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_CostCategoryIdProperty, edr.GetInteger("CostCategoryId"))
            LoadProperty(_CostCategoryCodeProperty, edr.GetString("CostCategoryCode"))
            LoadProperty(_CostCategoryDescriptionProperty, edr.GetString("CostCategoryDescription"))
            LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
            LoadProperty(_TaxCodeIdProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
            LoadProperty(_ForeignUnitCostProperty, edr.GetDecimal("ForeignUnitCost"))
            LoadProperty(_ForeignTaxProperty, edr.GetDecimal("ForeignTax"))
            LoadProperty(_CurrencyIdProperty, edr.GetInteger("CurrencyId"))
            LoadProperty(_ExchangeRateIsFixedProperty, edr.GetBoolean("ExchangeRateIsFixed"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            ' Reads the header's Reference under its own alias; with both L.* and H.* selected,
            ' the "Reference" column name appears twice in the result.
            LoadProperty(_ReferenceProperty, edr.GetString("HeaderReference"))
            ' This overwrites the value loaded from TransactionNumber above, so the property ends
            ' up holding the header's estimate number.
            LoadProperty(_TransactionNumberProperty, edr.GetString("JobEstimateNumber"))
            ' Links the line to its header; the value equals the Id of the matching
            ' JobEstimateHeaderInfo.
            LoadProperty(_HeaderIdProperty, edr.GetInteger("JobEstimateId"))

            ' Outstanding is turned into a cost: unit cost (Cost / Quantity) times the outstanding
            ' column, rounded to currency decimals away from zero. For example, Cost 10, Quantity
            ' 3 and Outstanding 1 give 3.333… and then 3.33 with 2 decimals. When Quantity is zero
            ' the step is skipped, which avoids dividing by zero and leaves Outstanding at its
            ' default.
            If Quantity <> 0 Then LoadProperty(_OutstandingProperty, Decimal.Round((Cost / Quantity) * edr.GetDecimal("Outstanding"), UserDefaultManager.GetManager().CM.Currency.Decimals, MidpointRounding.AwayFromZero))

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Represents a readonly list of line detail records for the specified time frame.
    ''' </summary>
    <Serializable()> _
    Public Class JobEstimateLineInfoList
        Inherits CalvefenReadOnlyListBase(Of JobEstimateLineInfoList, JobEstimateLineInfo)

#Region "Constructor"

        ''' <summary>
        ''' Private so the list is only obtained through GetList.
        ''' </summary>
        Private Sub New()
            'Prevent Direct Creation
        End Sub

#End Region

#Region "Factory Method"

        ''' <summary>
        ''' Builds the same criteria as the header list, so both lists cover the same job and the
        ''' same inclusive date range.
        ''' </summary>
        Friend Shared Function GetList(ByVal JobId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As JobEstimateLineInfoList
            Return DataPortal.Fetch(Of JobEstimateLineInfoList)(New JobTransactionViewCriteria(JobId, StartDate, EndDate))
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Loads every posted estimate line for the job and period; if no rows match, the list is
        ''' left empty.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As JobTransactionViewCriteria)
            ' Unlocks the list for Add and silences change events while it loads; both are
            ' restored at the end.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    ' Uses the extended timeout instead of the default because this query joins
                    ' the line view to the header view.
                    cm.CommandTimeout = Database.DefaultExtendedCommandTimeOut
                    ' Lines are joined to headers on JobEstimateId, and every filter tests header
                    ' columns, so a line is included only when its header matches the job, the
                    ' date range and the posted flag.
                    cm.CommandText = String.Format("SELECT L.*, H.*, H.[Reference] AS HeaderReference " & _
                                                   "  FROM {0} L " & _
                                                   " INNER JOIN {1} H " & _
                                                   "    ON L.{2} = H.{3} " & _
                                                   " WHERE H.{4} = @JobId " & _
                                                   "   AND H.{5} >= @StartDate " & _
                                                   "   AND H.{5} <= @EndDate " & _
                                                   "   AND H.{6} = 1", _
                                                   "[jc].[JobEstimateLineExpanded]", "[jc].[JobEstimateExpanded]", "JobEstimateId", "JobEstimateId", "JobId", "TransactionDate", "IsPosted")
                    cm.Parameters.AddWithValue("@JobId", criteria.JobId)
                    cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    ' Each joined row becomes one line item.
                    Using edr As New ExtendedSafeDataReader(cm.ExecuteReader())
                        While edr.Read
                            Me.Add(JobEstimateLineInfo.GetObject(edr, TransactionType.JobEstimate))
                        End While
                    End Using
                End Using
            End Using

            ' Restores the read-only state and change notification that were suspended before
            ' loading.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

#End Region

End Namespace
