' Builds an editable stock-allocation worksheet for one customer and product filter over a date
' period, and saves the quantities allocated on its lines. The line list is loaded lazily from the
' current filters and reloaded whenever InvalidateData runs. The Allocate and Unallocate methods
' change each line's QuantityAllocate with list notifications switched off, then raise one change
' on LineList. Save first refreshes dirty lines from a stored procedure and drops fully met lines,
' then rejects the save if anything is invalid. Otherwise the data portal update locks the
' affected products and saves the child lines inside one transaction scope.
Imports System.Data.SqlClient
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Csla

Namespace Inventory.Transaction

    ''' <summary>
    ''' Implements the view-data hook so that callers can force the line list to reload from the
    ''' current filters.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class AllocateStock
        Inherits Calvefen.Vision.Platform.Core.CalvefenBusinessBase(Of AllocateStock)
        Implements Platform.Enquiry.IInvalidateViewData

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' The identity is a constant, so every instance of this worksheet reports the same Id of
        ''' 1.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return 1
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        <Required()> _
        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        <Required()> _
        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.PeriodChoice)
        <Required()> _
        Public Property PeriodChoice() As DateChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As DateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds either a comma-separated list of product ids or "-2" when no products were chosen,
        ''' as set in DataPortal_Create.
        ''' </summary>
        Private Shared ReadOnly _ProductIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductId)
        <Required()> _
        Public Property ProductId() As String
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProductIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the customer id as text, or "-2" when the criteria customer id is 0.
        ''' </summary>
        Private Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerId)
        <Required()> _
        Public Property CustomerId() As String
            Get
                Return GetProperty(_CustomerIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomerIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ShowUnAllocatedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowUnAllocated)
        Public Property ShowUnAllocated() As Boolean
            Get
                Return GetProperty(_ShowUnAllocatedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ShowUnAllocatedProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of AllocateStockLineList) = RegisterProperty(Of AllocateStockLineList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As AllocateStockLineList
            Get
                ' The first read triggers a load through InvalidateData, using whatever date
                ' range, customer, product and unallocated filters are set at that moment.
                If ReadProperty(_LineListProperty) Is Nothing Then Me.InvalidateData()
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#End Region

        ''' <summary>
        ''' Security checks are bypassed exactly when the general base reports CanAccess for this
        ''' type.
        ''' </summary>
        Protected Overrides ReadOnly Property BypassSecurityChecks() As Boolean
            Get
                Return CalvefenGeneralBusinessBase(Of AllocateStock).CanAccess
            End Get
        End Property

        ''' <summary>
        ''' Refreshes quantities on edited lines from the database before validating and saving, so
        ''' the save works against current outstanding, ordered and allocated figures.
        ''' </summary>
        Public Overrides Function Save() As AllocateStock

            ' List notifications are suppressed while lines are removed and refreshed, and the
            ' Finally block restores them even if the command fails.
            LineList.RaiseListChangedEvents = False
            Try
                'Fire our stored proc now rather than doing it in the DB
                'for each line - do this once and then for each line
                'deal with the quantites returned in the dataset 
                Using cm As ConnectionManager(Of SqlConnection) = Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlCommand = cm.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[ic].[refreshAllocatedStockLines]"
                        ' Only the distinct ids of dirty lines are sent as a table parameter, so
                        ' clean lines are never refreshed or removed here.
                        cmd.Parameters.AddTableParameter("@SalesOrderLines", (From p In LineList Where p.IsDirty Select p.Id).Distinct.ToList)

                        Using ecd As New ExtendedSafeDataReader(cmd.ExecuteReader)
                            Do While ecd.Read
                                'get our line and pass the values to it
                                Dim line As AllocateStockLine = (From obj As AllocateStockLine In LineList Where obj.Id = ecd.GetInt32("SalesOrderLineId")).First
                                ' A line with nothing outstanding is dropped from the list, so it
                                ' is not saved; any other line takes the three returned
                                ' quantities.
                                If ecd.GetDecimal("QuantityOutstanding") = 0 Then
                                    LineList.Remove(line)
                                Else
                                    line.RefreshQuantities(ecd.GetDecimal("QuantityOutstanding"), ecd.GetDecimal("QuantityOrdered"), ecd.GetDecimal("QuantityAllocated"))
                                End If
                            Loop
                        End Using
                    End Using
                End Using
            Finally
                LineList.RaiseListChangedEvents = True
            End Try
            ' Validity is checked only after the refresh, so the rules run against the refreshed
            ' quantities rather than the values the user saw.
            If Not IsValid Then
                Throw New CalvefenWarningException("Unable to allocate quantites required - the problem allocations are highlighted in the grid")
            End If

            ' The object was marked old at creation, so the base save routes to DataPortal_Update.
            Return MyBase.Save
        End Function

#Region " Generic Overrides and CriteriaObject "

        ''' <summary>
        ''' Dirtiness comes only from a loaded, dirty line list; changing the dates, filters or
        ''' period choice alone never makes the worksheet dirty. FieldExists is checked first so
        ''' that this test does not create the field.
        ''' </summary>
        Public Overrides ReadOnly Property IsDirty() As Boolean
            Get
                Return _
                    Me.FieldManager.FieldExists(_LineListProperty) AndAlso Not ReadProperty(_LineListProperty) Is Nothing AndAlso ReadProperty(_LineListProperty).IsDirty
            End Get
        End Property

        ''' <summary>
        ''' Sets QuantityAllocate to zero on every line, then raises a single change for LineList
        ''' instead of one per line.
        ''' </summary>
        Public Sub UnallocateAll()
            'in order to handle this as well as
            'location changes properly we need to do this manually
            LineList.RaiseListChangedEvents = False
            Try
                ' ToList takes a snapshot of the lines, so the loop does not run over the live
                ' list while it is being changed.
                LineList.ToList.ForEach(Sub(o) o.QuantityAllocate = 0)
            Finally
                LineList.RaiseListChangedEvents = True
                'manally raise list changed so the grid binds correctly
                Me.PropertyHasChanged(_LineListProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Clears QuantityAllocate only on lines whose Id is in sourceList; ids with no matching
        ''' line are ignored.
        ''' </summary>
        Public Sub Unallocate(ByVal sourceList As List(Of Integer))
            'in order to handle this as well as
            'location changes properly we need to do this manually
            LineList.RaiseListChangedEvents = False
            Try
                Call (From obj As AllocateStockLine In LineList Where sourceList.Contains(obj.Id)).ToList.ForEach(Sub(o) o.QuantityAllocate = 0)
            Finally
                LineList.RaiseListChangedEvents = True
                'manally raise list changed so the grid binds correctly
                Me.PropertyHasChanged(_LineListProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' For each selected line with free stock, allocation is capped at the outstanding
        ''' quantity. For example, with 10 outstanding, 2 allocated and 5 free, the allocation
        ''' becomes 7; with 8 free it becomes 10. Lines with no free stock are left unchanged.
        ''' </summary>
        Public Sub Allocate(ByVal sourceList As List(Of Integer))

            LineList.RaiseListChangedEvents = False

            'all we do here is allocate the outstanding qty to
            'the selected lines that have free stock
            Try
                Dim line As AllocateStockLine = Nothing
                For Each objId As Integer In sourceList
                    line = (From obj As AllocateStockLine In LineList Where obj.Id = objId).FirstOrDefault
                    'This means that the qty free already includes the selected qty
                    If line.QuantityFree > 0 Then
                        ' Free plus already-allocated is compared with outstanding so that the
                        ' total allocation never goes past what is outstanding.
                        If line.QuantityFree + line.QuantityAllocate >= line.QuantityOutstanding Then
                            line.QuantityAllocate = line.QuantityOutstanding
                        Else
                            'therefore allocate all available stock
                            line.QuantityAllocate += line.QuantityFree
                        End If
                    End If
                Next
            Finally
                LineList.RaiseListChangedEvents = True
                ' One change is raised on LineList after all lines are updated, so bound views
                ' refresh once.
                Me.PropertyHasChanged(_LineListProperty.Name)
            End Try
        End Sub

        Public Sub UnallocateAllReservedStock()
            ' Picks lines that have an allocated quantity and a reserve date before the system
            ' date. A missing reserve date counts as Date.MaxValue, so such lines are never
            ' picked.
            Unallocate((From p In LineList Where p.QuantityAllocated > 0 AndAlso _
                        p.ReserveDate.GetValueOrDefault(Date.MaxValue) < UserDefaultManager.GetManager.CM.SystemDate Select p.Id).ToList)
        End Sub

        ''' <summary>
        ''' Applies the same past-reserve-date filter as UnallocateAllReservedStock, but only to
        ''' lines whose ids are in sourceList.
        ''' </summary>
        Public Sub UnallocateReservedStock(ByVal sourceList As List(Of Integer))
            'in order to handle this as well as
            'location changes properly we need to do this manually
            LineList.RaiseListChangedEvents = False
            Try
                Call (From obj As AllocateStockLine In LineList _
                    Where sourceList.Contains(obj.Id) _
                    AndAlso obj.QuantityAllocated > 0 _
                    AndAlso obj.ReserveDate.GetValueOrDefault(Date.MaxValue) < UserDefaultManager.GetManager.CM.SystemDate) _
                    .ToList.ForEach(Sub(o) o.QuantityAllocate = 0)
            Finally
                LineList.RaiseListChangedEvents = True
                'manally raise list changed so the grid binds correctly
                Me.PropertyHasChanged(_LineListProperty.Name)
            End Try
        End Sub

        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                Return MyBase.IsValid
            End Get
        End Property

        ''' <summary>
        ''' Collects the distinct product ids of dirty lines into a single-column table and passes
        ''' it to the product-locking procedure before any child is written.
        ''' </summary>
        Protected Sub DoCheckRulesWithLocking()
            Dim dt As New DataTable
            dt.Columns.Add("ProductId", GetType(Integer))

            For Each productId As Integer In (From obj As AllocateStockLine In CType(LineList, IQueryable) Where obj.IsDirty Select lineProductId = obj.ProductId).Distinct
                dt.Rows.Add(productId)
            Next

            ScalarCommand.ExecuteNonQuery("[ic].[lockProductProcessing]", New Dictionary(Of String, Object)() From {{"@Products", dt}}, False)
        End Sub

        ''' <summary>
        ''' Start and end dates are read-only unless PeriodChoice is Custom, because the preset
        ''' choices fill in the dates themselves.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If Not Me.PeriodChoice = DateChoice.Custom Then Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The start/end rule is attached to StartDate only.
            ValidationRules.AddRule(Of AllocateStock)(AddressOf ValidateStartEnd, _StartDateProperty)
            ' Making EndDate a dependent of StartDate reruns the StartDate rules whenever EndDate
            ' changes, so the error appears on the start date either way.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

            ' Attaching SetStartEndDate as a rule on PeriodChoice means that changing the choice
            ' fills in the dates.
            ValidationRules.AddRule(Of AllocateStock)(AddressOf SetStartEndDate, _PeriodChoiceProperty)
        End Sub

        ''' <summary>
        ''' Fails only when the start is strictly after the end; equal dates pass.
        ''' </summary>
        Private Shared Function ValidateStartEnd(ByVal target As AllocateStock, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Sets the period from the system date back to a preset offset. For example, with a system
        ''' date of 15 March, LastQuarter gives 15 December to 15 March. Custom and any other choice
        ''' leave the dates as they are.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As AllocateStock, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Select Case target.PeriodChoice
                Case DateChoice.LastMonth
                    ' LoadProperty is used so that these writes bypass the CanWriteProperty block
                    ' that applies to non-custom choices.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            End Select
            ' The date rule is rechecked by hand because LoadProperty does not trigger rules.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            ' This rule always passes, so it exists only for its side effect on the dates.
            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The constructor is private, so instances come only from GetObject through the data
        ''' portal.
        ''' </summary>
        Private Sub New()
            'only at the BO level for this BO
            Me.DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Uses DataPortal.Create rather than a fetch; the creation path loads the filters and
        ''' marks the object old.
        ''' </summary>
        Public Shared Function GetObject(ByVal customerId As Integer, ByVal productIds As List(Of Integer), _
                                         ByVal dateRange As DateChoice, ByVal startDate As DateTime, _
                                         ByVal endDate As DateTime, ByVal showUnallocated As Boolean) As AllocateStock
            'its always read / write i.e editable
            Return DataPortal.Create(Of AllocateStock)(New AllocateStockCriteria(customerId, productIds, dateRange, startDate, endDate, showUnallocated))
        End Function

        ''' <summary>
        ''' Carries the filter values through the data portal to DataPortal_Create and is marked
        ''' Serializable so that it can cross that boundary.
        ''' </summary>
        <Serializable()> _
        Private Class AllocateStockCriteria
            Inherits CriteriaBase

            Private _customerId As Integer
            Public ReadOnly Property CustomerId() As Integer
                Get
                    Return _customerId
                End Get
            End Property

            Private _productIds As List(Of Integer)
            Public ReadOnly Property ProductIds() As List(Of Integer)
                Get
                    Return _productIds
                End Get
            End Property

            Private _showUnallocated As Boolean
            Public ReadOnly Property ShowUnallocated() As Boolean
                Get
                    Return _showUnallocated
                End Get
            End Property

            Private _dateRange As DateChoice
            Public ReadOnly Property DateRange() As DateChoice
                Get
                    Return _dateRange
                End Get
            End Property

            Private _startDate As DateTime
            Public ReadOnly Property StartDate() As DateTime
                Get
                    Return _startDate
                End Get
            End Property

            Private _EndDate As DateTime
            Public ReadOnly Property EndDate() As DateTime
                Get
                    Return _EndDate
                End Get
            End Property

            Public Sub New(ByVal customerId As Integer, ByVal productIds As List(Of Integer), _
                                         ByVal dateRange As DateChoice, ByVal startDate As DateTime, _
                                         ByVal endDate As DateTime, ByVal showUnallocated As Boolean)
                _customerId = customerId
                _productIds = productIds
                _showUnallocated = showUnallocated
                _dateRange = dateRange
                _startDate = startDate
                _EndDate = endDate
            End Sub
        End Class

        Private Overloads Sub DataPortal_Create(ByVal criteria As AllocateStockCriteria)
            ' SetProperty is used here, unlike the loads below, so that the PeriodChoice rule runs
            ' and presets the dates for non-custom choices.
            SetProperty(_PeriodChoiceProperty, criteria.DateRange)
            ' Only a Custom choice keeps the dates from the criteria; preset choices take their
            ' dates from SetStartEndDate.
            If criteria.DateRange = DateChoice.Custom Then
                LoadProperty(_StartDateProperty, criteria.StartDate)
                LoadProperty(_EndDateProperty, criteria.EndDate)
            End If
            ' For example, customer 0 becomes "-2" and customer 42 becomes "42".
            LoadProperty(_CustomerIdProperty, If(criteria.CustomerId = 0, "-2", criteria.CustomerId.ToString))
            ' For example, product ids {4, 7} become "4,7", and an empty list becomes "-2".
            LoadProperty(_ProductIdProperty, If(criteria.ProductIds.Count = 0, "-2", String.Join(",", criteria.ProductIds)))
            LoadProperty(_ShowUnAllocatedProperty, criteria.ShowUnallocated)

            ' Rules are checked after all the loads, because LoadProperty skips validation.
            CheckRules()

            MyBase.DataPortal_Create()
            ' Marking the object old makes later saves run DataPortal_Update instead of an insert.
            Me.MarkOld()
        End Sub


#End Region

#Region " DataPersistence "

        ''' <summary>
        ''' Insert and update share DoInsertUpdate, each inside a transaction scope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Products are locked before children are updated, so the lock is taken within the same
        ''' transaction as the line writes.
        ''' </summary>
        Private Sub DoInsertUpdate()
            DoCheckRulesWithLocking()
            FieldManager.UpdateChildren()
        End Sub

#End Region

        ''' <summary>
        ''' Clears the cached list and loads a new one from the current StartDate, EndDate,
        ''' CustomerId, ProductId and ShowUnAllocated values; this is also how the LineList getter
        ''' loads lazily.
        ''' </summary>
        Public Sub InvalidateData() Implements Platform.Enquiry.IInvalidateViewData.InvalidateData
            SetProperty(_LineListProperty, Nothing)
            LoadProperty(_LineListProperty, AllocateStockLineList.GetList(StartDate, EndDate, CustomerId, ProductId, ShowUnAllocated))
        End Sub

    End Class

End Namespace
