' Loads read-only views of service requests for display. ServiceRequestDetailInfo fetches one
' request through the [sv].[getServiceRequest] stored procedure. It keeps scalar columns as
' registered properties and related records as raw integer ids, which its navigation properties
' resolve through DetailInfoCache each time they are read. ServiceRequestInfoList runs
' [sv].[getServiceRequestInfo], which returns two result sets: the first sets up custom fields,
' and the second has one row per request. ServiceRequestInfo turns each row of the second set into
' a child whose code/description pairs are already combined into display strings.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Service.Enquiry

Namespace Service

    ''' <summary>
    ''' Detailed read-only view of one service request, built only through the shared GetObject
    ''' overloads, which go through the data portal into DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceRequestDetailInfo
        Inherits CalvefenReadOnlyBase(Of ServiceRequestDetailInfo)

#Region " Business Methods "

        Private Shared _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared _ServiceRequestNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequestNumber)
        Public ReadOnly Property ServiceRequestNumber() As String
            Get
                Return GetProperty(_ServiceRequestNumberProperty)
            End Get
        End Property
        Private Shared _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared _IssueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Issue)
        Public ReadOnly Property Issue() As String
            Get
                Return GetProperty(_IssueProperty)
            End Get
        End Property

        Private Shared _ResolutionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Resolution)
        Public ReadOnly Property Resolution() As String
            Get
                Return GetProperty(_ResolutionProperty)
            End Get
        End Property

        Private Shared _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Private Shared _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Public ReadOnly Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
        End Property

        ''' <summary>
        ''' The dates are nullable, and DataPortal_Fetch loads them with GetNullableDateTime. A
        ''' request that has not been started, for example, can carry Nothing here instead of a
        ''' default date.
        ''' </summary>
        Private Shared _LoggedDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.LoggedDate)
        Public ReadOnly Property LoggedDate() As Date?
            Get
                Return GetProperty(_LoggedDateProperty)
            End Get
        End Property

        Private Shared _StartDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.StartDate)
        Public ReadOnly Property StartDate() As Date?
            Get
                Return GetProperty(_StartDateProperty)
            End Get
        End Property
        Private Shared _TargetCompletionProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.TargetCompletion)
        Public ReadOnly Property TargetCompletion() As Date?
            Get
                Return GetProperty(_TargetCompletionProperty)
            End Get
        End Property
        Private Shared _ActualCompletionProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.ActualCompletion)
        Public ReadOnly Property ActualCompletion() As Date?
            Get
                Return GetProperty(_ActualCompletionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set only by DataPortal_Fetch from the ServiceItemMeterId column. The meter is found by
        ''' scanning ServiceItem.Meters, so it depends on the service item resolving first, and
        ''' FirstOrDefault yields Nothing when no meter has this id.
        ''' </summary>
        Private _MeterId As Integer
        Public ReadOnly Property ServiceItemMeter() As ServiceItemMeterDetailInfo
            Get
                Return ServiceItem.Meters.FirstOrDefault(Function(met) met.Id = _MeterId)
            End Get
        End Property
        ''' <summary>
        ''' These id fields are plain private fields, not registered properties. Each property below
        ''' calls DetailInfoCache.GetCache().GetObject with its id on every read, so the related
        ''' info objects are not stored on this instance.
        ''' </summary>
        Private _ServiceItemId As Integer
        Public ReadOnly Property ServiceItem() As ServiceItemDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of ServiceItemDetailInfo)(_ServiceItemId)
            End Get
        End Property
        Private _DepartmentId As Integer
        Public ReadOnly Property Department() As DepartmentDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of DepartmentDetailInfo)(_DepartmentId)
            End Get
        End Property
        Private _RequestTypeId As Integer
        Public ReadOnly Property RequestType() As RequestTypeDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of RequestTypeDetailInfo)(_RequestTypeId)
            End Get
        End Property
        Private _CustomerId As Integer
        Public ReadOnly Property Customer() As Platform.Debtors.CustomerDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Debtors.CustomerDetailInfo)(_CustomerId)
            End Get
        End Property
        ''' <summary>
        ''' Customer and InvoiceCustomer come from separate columns and may resolve to different
        ''' customers, though both are looked up as CustomerDetailInfo.
        ''' </summary>
        Private _InvoiceCustomerId As Integer
        Public ReadOnly Property InvoiceCustomer() As Platform.Debtors.CustomerDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Debtors.CustomerDetailInfo)(_InvoiceCustomerId)
            End Get
        End Property
        Private _StatusId As Integer
        Public ReadOnly Property Status() As Calvefen.Vision.Platform.Common.StatusDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Common.StatusDetailInfo)(_StatusId)
            End Get
        End Property
        Private _PriorityId As Integer
        Public ReadOnly Property Priority() As Common.PriorityDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Common.PriorityDetailInfo)(_PriorityId)
            End Get
        End Property
        Private _RequestTemplateId As Integer
        Public ReadOnly Property RequestTemplate() As RequestTemplateDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of RequestTemplateDetailInfo)(_RequestTemplateId)
            End Get
        End Property
        ''' <summary>
        ''' Goes through Status, so it needs the status id to resolve in the cache. Any OpenStatus
        ''' other than Closed counts as active.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean
            Get
                Return (Status.OpenStatus <> Enumerations.OpenStatus.Closed)
            End Get
        End Property
        ''' <summary>
        ''' Stays False unless DataPortal_Fetch reads a row. Fetching an id with no matching row
        ''' still returns an object, with default values and IsValid False.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property
        ''' <summary>
        ''' Runs a new database query on every read. Each PostSC row still outstanding adds
        ''' Outstanding times its unit charge, where the unit charge is EstimatedCharge cast to
        ''' DECIMAL(35,15) so the division keeps its fraction. For example, Outstanding 2 with
        ''' EstimatedCharge 30 and Quantity 3 adds 2 * 10 = 20. Rows with Outstanding 0 are filtered
        ''' out.
        ''' </summary>
        Public ReadOnly Property OutstandingCharges() As Decimal
            Get
                Return ScalarCommand.Execute(Of Decimal)("SELECT SUM(Outstanding * (CAST(EstimatedCharge AS DECIMAL(35,15)) / Quantity)) FROM [trn].[PostSC] WHERE ServiceRequestId = @ServiceRequestId AND Outstanding <> 0", "@ServiceRequestId", Id)
            End Get
        End Property
        ''' <summary>
        ''' Same calculation as OutstandingCharges, but with Debit minus Credit as the line amount.
        ''' For example, Debit 50, Credit 10, Quantity 4 and Outstanding 1 gives 1 * 40 / 4 = 10.
        ''' </summary>
        Public ReadOnly Property OutstandingCosts() As Decimal
            Get
                Return ScalarCommand.Execute(Of Decimal)("SELECT SUM(Outstanding * (CAST(Debit-Credit AS DECIMAL(35,15)) / Quantity)) FROM [trn].[PostSC] WHERE ServiceRequestId = @ServiceRequestId AND Outstanding <> 0", "@ServiceRequestId", Id)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Wraps the id in a SingleCriteria so the data portal routes the call to the
        ''' DataPortal_Fetch overload that takes that criteria type.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As ServiceRequestDetailInfo
            Return DataPortal.Fetch(Of ServiceRequestDetailInfo)(New SingleCriteria(Of ServiceRequestDetailInfo, Integer)(Id))
        End Function
        ''' <summary>
        ''' Resolves a ServiceRequestNumber to its id with a scalar query, then fetches by id. When
        ''' no row matches, the nullable result falls back to 0 through GetValueOrDefault. An
        ''' unknown number therefore becomes a fetch of id 0, and IsValid on the result shows
        ''' whether anything was found.
        ''' </summary>
        Public Shared Function GetObject(ByVal number As String) As ServiceRequestDetailInfo
            Dim id As Integer?

            ' String.Format only inserts the fixed column and table names. The request number
            ' itself reaches SQL as the @Number parameter.
            Dim cmdText As String = String.Format("SELECT {0} FROM {1}" & vbCrLf & "                                                    WHERE {2} = @Number",
                                                    "ServiceRequestId",
                                                    "[sv].[ServiceRequest]",
                                                    "ServiceRequestNumber")

            id = ScalarCommand.Execute(Of Integer?)(cmdText, "@Number", number)

            Return GetObject(id.GetValueOrDefault(0))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads the single request row returned for criteria.Value. Scalar columns go into
        ''' registered properties through LoadProperty, and foreign keys go into the private id
        ''' fields used by the navigation properties.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceRequestDetailInfo, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceRequest]"
                    cmd.Parameters.AddWithValue("@ServiceRequestId", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            ' Only the first row is read. With no row, every property keeps its
                            ' default and _isValid stays False.
                            If .Read Then
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("ServiceRequestId"))
                                LoadProperty(_ServiceRequestNumberProperty, .GetString("ServiceRequestNumber"))
                                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                                LoadProperty(_IssueProperty, .GetString("Issue"))
                                LoadProperty(_ResolutionProperty, .GetString("Resolution"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                ' Column and property names differ for the dates: LoggedOn goes to
                                ' LoggedDate, StartedOn to StartDate, and CompletedOn to
                                ' ActualCompletion.
                                LoadProperty(_LoggedDateProperty, .GetNullableDateTime("LoggedOn"))
                                LoadProperty(_StartDateProperty, .GetNullableDateTime("StartedOn"))
                                LoadProperty(_ActualCompletionProperty, .GetNullableDateTime("CompletedOn"))

                                ' Only the ids are stored here. Loading the related objects is
                                ' left to the property getters, which use DetailInfoCache.
                                _RequestTemplateId = .GetInteger("ServiceRequestTemplateId")
                                _ServiceItemId = .GetInteger("ServiceItemId")
                                _DepartmentId = .GetInteger("DepartmentId")
                                _RequestTypeId = .GetInteger("RequestTypeId")
                                _StatusId = .GetInteger("StatusId")
                                _PriorityId = .GetInteger("PriorityId")
                                _CustomerId = .GetInteger("CustomerId")
                                _InvoiceCustomerId = .GetInteger("InvoiceCustomerId")
                                _MeterId = .GetInteger("ServiceItemMeterId")

                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Flat, read-only list entry for one service request. Most related records are held as
    ''' ready-made display strings rather than objects. Instances are created only by
    ''' ServiceRequestInfoList, one per reader row.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceRequestInfo
        Inherits CalvefenReadOnlyBase(Of ServiceRequestInfo)
        Implements IExtendedPropertyInfoList

#Region " Business Methods "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property
        Private _ServiceRequestNumber As String
        Public ReadOnly Property ServiceRequestNumber() As String
            Get
                Return _ServiceRequestNumber
            End Get
        End Property
        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property
        Private _Customer As String
        Public ReadOnly Property Customer() As String
            Get
                Return _Customer
            End Get
        End Property
        Private _PrioritySortOrder As Integer
        Public ReadOnly Property PrioritySortOrder() As Integer
            Get
                Return _PrioritySortOrder
            End Get
        End Property
        Private _Priority As String
        Public ReadOnly Property Priority() As String
            Get
                Return _Priority
            End Get
        End Property
        Private _Status As String
        Public ReadOnly Property Status() As String
            Get
                Return _Status
            End Get
        End Property

        Private _RequestType As String
        Public ReadOnly Property RequestType() As String
            Get
                Return _RequestType
            End Get
        End Property

        Private _Department As String
        Public ReadOnly Property Department() As String
            Get
                Return _Department
            End Get
        End Property
        Private _Area As String
        Public ReadOnly Property Area() As String
            Get
                Return _Area
            End Get
        End Property
        Private _LoggedOn As Date?
        Public ReadOnly Property LoggedOn() As Date?
            Get
                Return _LoggedOn
            End Get
        End Property
        Private _StartedOn As Date?
        Public ReadOnly Property StartedOn() As Date?
            Get
                Return _StartedOn
            End Get
        End Property
        Private _ClosedOn As Date?
        Public ReadOnly Property ClosedOn() As Date?
            Get
                Return _ClosedOn
            End Get
        End Property
        Private _ScheduledOn As Date?
        Public ReadOnly Property ScheduledOn() As Date?
            Get
                Return _ScheduledOn
            End Get
        End Property
        Private _Staff As String
        Public ReadOnly Property Staff() As String
            Get
                Return _Staff
            End Get
        End Property
        Private _ServiceItem As String
        Public ReadOnly Property ServiceItem() As String
            Get
                Return _ServiceItem
            End Get
        End Property
        Private _ServiceItemId As Integer
        Public ReadOnly Property ServiceItemId() As Integer
            Get
                Return _ServiceItemId
            End Get
        End Property
        Private _UniqueIdentifier As String
        Public ReadOnly Property UniqueIdentifier() As String
            Get
                Return _UniqueIdentifier
            End Get
        End Property
        Private _Group As String
        Public ReadOnly Property [Group]() As String
            Get
                Return _Group
            End Get
        End Property
        Private _SortCode As String
        Public ReadOnly Property SortCode() As String
            Get
                Return _SortCode
            End Get
        End Property
        Private _Product As String
        Public ReadOnly Property Product() As String
            Get
                Return _Product
            End Get
        End Property
        Private _FixedAsset As String
        Public ReadOnly Property FixedAsset() As String
            Get
                Return _FixedAsset
            End Get
        End Property
        Private _Model As String
        Public ReadOnly Property Model() As String
            Get
                Return _Model
            End Get
        End Property

        Private _ExtendedProperties As ICustomFields
        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _ExtendedProperties
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Friend factory called by ServiceRequestInfoList while the reader is on a row. FetchChild
        ''' passes the same reader to Child_Fetch, which reads only the current row and does not
        ''' advance it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceRequestInfo
            Return DataPortal.FetchChild(Of ServiceRequestInfo)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Copies the current reader row into plain fields. Most related records are stored as a
        ''' single string built by CommonCommands.FormatCodeAndDescription from the record's code
        ''' column and its description column.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("ServiceRequestId")
                _ServiceRequestNumber = .GetString("ServiceRequestNumber")
                _Description = .GetString("Description")
                _Customer = CommonCommands.FormatCodeAndDescription(.GetString("CustomerCode"), .GetString("CustomerName"))
                ' Kept as a raw integer alongside the formatted Priority text, so entries can be
                ' ordered by priority number instead of by the combined string.
                _PrioritySortOrder = .GetInteger("PrioritySortOrder")
                _Priority = CommonCommands.FormatCodeAndDescription(.GetString("PriorityCode"), .GetString("PriorityDescription"))
                _Status = CommonCommands.FormatCodeAndDescription(.GetString("StatusCode"), .GetString("StatusDescription"))
                _RequestType = CommonCommands.FormatCodeAndDescription(.GetString("RequestTypeCode"), .GetString("RequestTypeDescription"))
                _Department = CommonCommands.FormatCodeAndDescription(.GetString("DepartmentCode"), .GetString("DepartmentDescription"))
                _Area = CommonCommands.FormatCodeAndDescription(.GetString("AreaCode"), .GetString("AreaDescription"))
                _LoggedOn = .GetNullableDateTime("LoggedOn")
                _StartedOn = .GetNullableDateTime("StartedOn")
                _ClosedOn = .GetNullableDateTime("ClosedOn")
                ' The staff description joins first and last name with a space and then trims. A
                ' blank first name with last name "Smith" gives "Smith" with no leading space.
                _Staff = CommonCommands.FormatCodeAndDescription(.GetString("StaffCode"), String.Format("{0} {1}", .GetString("FirstName"), .GetString("LastName")).Trim)
                _ScheduledOn = .GetNullableDateTime("ScheduledOn")
                _ServiceItem = CommonCommands.FormatCodeAndDescription(.GetString("ServiceItemCode"), .GetString("ServiceItemDescription"))
                ' ServiceItemId is kept as a number alongside the ServiceItem display string, so
                ' the entry can be linked to the service item's own record.
                _ServiceItemId = .GetInteger("ServiceItemId")
                _UniqueIdentifier = .GetString("UniqueIdentifier")
                _Product = CommonCommands.FormatCodeAndDescription(.GetString("ProductCode"), .GetString("ProductDescription"))
                _FixedAsset = CommonCommands.FormatCodeAndDescription(.GetString("FixedAssetCode"), .GetString("FixedAssetDescription"))
                _Model = CommonCommands.FormatCodeAndDescription(.GetString("ModelCode"), .GetString("ModelDescription"))
                _Group = CommonCommands.FormatCodeAndDescription(.GetString("ServiceGroupCode"), .GetString("ServiceGroupDescription"))
                _SortCode = CommonCommands.FormatCodeAndDescription(.GetString("SortCodeCode"), .GetString("SortCodeDescription"))

                ' Extended properties are loaded only when the
                ' ServiceRequestExtendedPropertyInfoList type can be accessed; otherwise the field
                ' stays Nothing. The fetch uses _Id, so it must run after the id is read above.
                If CalvefenReadOnlyListBase(Of ServiceRequestExtendedPropertyInfoList, ExtendedPropertyInfo).CanAccess Then
                    _ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of ServiceRequestInfo))(_Id, edr)
                End If
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only collection of ServiceRequestInfo entries. DataPortal_Fetch fills it in one pass
    ''' over a two-result-set reader.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceRequestInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceRequestInfoList, ServiceRequestInfo)
        Implements IExtendedPropertyInfoList

#Region " Business Methods "

        ''' <summary>
        ''' List-level custom field set, fetched once per load after InitFields has read the field
        ''' definitions from the first result set.
        ''' </summary>
        Private _ExtendedProperties As ICustomFields
        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _ExtendedProperties
            End Get
        End Property

        ''' <summary>
        ''' Names the cache "ServiceRequest" and lists the related properties kept with it. The base
        ''' list reads this through the CacheProperities override.
        ''' </summary>
        Private _CacheProperties As New CacheRepository("ServiceRequest", New List(Of String) From {"Department", "RequestType", "Customer", "Priority", "Status", "Product", "FixedAsset", "ServiceItem"})

        Friend Overrides ReadOnly Property CacheProperities As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of ServiceRequestInfoList, Date?)(Nothing))
        End Sub

        ''' <summary>
        ''' Fills the list from [sv].[getServiceRequestInfo]. The base list is made writable, and
        ''' its change events are switched off, so Add works and does not raise a ListChanged event
        ''' for every row. Both settings are restored after the reader is closed.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceRequestInfoList, Date?))
            MyBase.IsReadOnly = False
            MyBase.RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceRequestInfo]"
                    ' Uses Database.DefaultExtendedCommandTimeOut instead of the command's own
                    ' default timeout.
                    cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut
                    cmd.Parameters.AddWithValue("@OnlyOpenServiceRequests", False)
                    ' When the criteria holds no date, the parameter is left out completely rather
                    ' than sent as NULL.
                    If criteria.Value.HasValue Then cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' InitFields consumes the first result set, keyed by the ServiceRequest
                        ' type name. It must run before any CustomFields FetchChild and before the
                        ' reader moves on with NextResult.
                        CustomFields(Of ServiceRequestInfo).InitFields(GetType(ServiceRequest).Name, dr)

                        If CalvefenReadOnlyListBase(Of ServiceRequestExtendedPropertyInfoList, ExtendedPropertyInfo).CanAccess Then
                            _ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of ServiceRequestInfo))()
                        End If

                        ' Moves to the second result set, which holds the request rows. Each row
                        ' is handed to ServiceRequestInfo.GetObject while the reader sits on it.
                        dr.NextResult()

                        While dr.Read
                            Add(ServiceRequestInfo.GetObject(dr))
                        End While

                    End Using

                End Using

            End Using
            ' Locks the list again and turns events back on once every row has been added.
            MyBase.IsReadOnly = True
            MyBase.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
