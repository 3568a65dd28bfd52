' Loads read-only activity summaries for the current user from the platform database and keeps
' them cacheable. MyActivityInfoList runs [crm].[getActivityInfo], optionally only for rows after
' a last retrieval date. It turns each result row into an ActivityInfo through GetObject, which
' hands the reader to Child_Fetch via the CSLA data portal. Child_Fetch maps columns to registered
' properties, joining code and description columns for category, status, priority and the customer
' or supplier party. ItemsRemovedFromCache asks the database which of the ids already in the list
' were removed since a given time, using the cache repository the list creates in its constructor.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Commands.CommonCommands

Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace ContactManagement.Transaction

    ''' <summary>
    ''' Each value is held in a registered CSLA property and set only through LoadProperty in
    ''' Child_Fetch, so callers can read values but never change them.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ActivityInfo
        Inherits CalvefenReadOnlyBase(Of ActivityInfo)

#Region " Public Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Overrides the base Id with the value read from the ActivityId column;
                ' ItemsRemovedFromCache sends these ids to the database.
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Each RegisterProperty call ties a shared PropertyInfo to its property through the
        ''' lambda, and the same field must be passed to both GetProperty and LoadProperty for a
        ''' value to round-trip.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)


        Public ReadOnly Property ActivityNumber() As String
            Get
                Return GetProperty(_activityNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _activityNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ActivityNumber)

        Public ReadOnly Property Subject() As String
            Get
                Return GetProperty(_SubjectProperty)
            End Get
        End Property
        Private Shared ReadOnly _SubjectProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Subject)

        Public ReadOnly Property UserName() As String
            Get
                Return GetProperty(_userNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _userNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UserName)

        Public ReadOnly Property Category() As String
            Get
                Return GetProperty(_categoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _categoryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Category)

        Public ReadOnly Property Status() As String
            Get
                Return GetProperty(_statusProperty)
            End Get
        End Property
        Private Shared ReadOnly _statusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Status)

        Public ReadOnly Property Priority() As String
            Get
                Return GetProperty(_priorityProperty)
            End Get
        End Property
        Private Shared ReadOnly _priorityProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Priority)

        ''' <summary>
        ''' Numeric ordering value read from the PrioritySortOrder column, kept apart from the
        ''' formatted Priority text.
        ''' </summary>
        Public ReadOnly Property PrioritySortOrder() As Integer
            Get
                Return GetProperty(_prioritySortOrderProperty)
            End Get
        End Property
        Private Shared ReadOnly _prioritySortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PrioritySortOrder)

        Public ReadOnly Property ActivityType() As Enumerations.ActivityType
            Get
                Return GetProperty(_activityTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _activityTypeProperty As PropertyInfo(Of ActivityType) = RegisterProperty(Of ActivityType)(Function(c) c.ActivityType)

        ''' <summary>
        ''' Computed on each read, not stored: ToString("g") yields the enum member name, for
        ''' example "PhoneCall", or the number when the value matches no member, and ToFriendlyName
        ''' then reformats that text.
        ''' </summary>
        Public ReadOnly Property ActivityTypeName() As String
            Get
                Return ActivityType.ToString("g").ToFriendlyName
            End Get
        End Property

        Public ReadOnly Property Party() As String
            Get
                Return GetProperty(_partyProperty)
            End Get
        End Property
        Private Shared ReadOnly _partyProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Party)

        ''' <summary>
        ''' Holds "Customer", "Supplier" or, when the row names neither, "Company"; see Child_Fetch.
        ''' </summary>
        Public ReadOnly Property PartyType() As String
            Get
                Return GetProperty(_partyTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _partyTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyType)

        ''' <summary>
        ''' Nullable because it is read with GetNullableDateTime, unlike CreatedOn and
        ''' LastModifiedOn, which use GetDateTime.
        ''' </summary>
        Public ReadOnly Property StartedOn() As DateTime?
            Get
                Return GetProperty(_startedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _startedOnProperty As PropertyInfo(Of System.Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.StartedOn)

        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_createdByProperty)
            End Get
        End Property
        Private Shared ReadOnly _createdByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)

        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_createdOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _createdOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)

        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_lastModifiedByProperty)
            End Get
        End Property
        Private Shared ReadOnly _lastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)

        Public ReadOnly Property LastModifiedOn() As DateTime
            Get
                Return GetProperty(_lastModifiedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _lastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.LastModifiedOn)

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Expects the reader already positioned on a row by the caller's Read loop; FetchChild
        ''' creates the object and runs Child_Fetch with the same reader, so this call itself
        ''' advances no rows.
        ''' </summary>
        Friend Overloads Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader) As ActivityInfo
            Return DataPortal.FetchChild(Of ActivityInfo)(edr)
        End Function

        ''' <summary>
        ''' Column names must match those returned by [crm].[getActivityInfo]; category, status and
        ''' priority each combine a code column and a description column through
        ''' FormatCodeAndDescription.
        ''' </summary>
        Protected Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("ActivityId"))
                LoadProperty(_activityNumberProperty, .GetString("ActivityNumber"))
                LoadProperty(_SubjectProperty, .GetString("Subject"))
                LoadProperty(_categoryProperty, FormatCodeAndDescription(.GetString("CategoryCode"), .GetString("CategoryDescription")))
                LoadProperty(_statusProperty, FormatCodeAndDescription(.GetString("StatusCode"), .GetString("StatusDescription")))
                LoadProperty(_priorityProperty, FormatCodeAndDescription(.GetString("PriorityCode"), .GetString("PriorityDescription")))
                LoadProperty(_prioritySortOrderProperty, .GetInteger("PrioritySortOrder"))
                LoadProperty(_userNameProperty, .GetString("UserName"))
                LoadProperty(_activityTypeProperty, .GetEnum(Of ActivityType)("ActivityTypeId"))
                ' Company is the fallback: it stays unless a customer or supplier code is present,
                ' and in that case Party is left unloaded.
                LoadProperty(_partyTypeProperty, "Company")

                ' Customer wins when both codes are set: a row with both CustomerCode and
                ' SupplierCode yields the customer and PartyType "Customer". SupplierCode is
                ' checked only when CustomerCode is DBNull.
                If Not .IsDBNull("CustomerCode") Then
                    LoadProperty(_partyProperty, FormatCodeAndDescription(.GetString("CustomerCode"), .GetString("CustomerName")))
                    LoadProperty(_partyTypeProperty, "Customer")
                ElseIf Not .IsDBNull("SupplierCode") Then
                    LoadProperty(_partyProperty, FormatCodeAndDescription(.GetString("SupplierCode"), .GetString("SupplierName")))
                    LoadProperty(_partyTypeProperty, "Supplier")
                End If

                LoadProperty(_startedOnProperty, .GetNullableDateTime("StartedOn"))

                LoadProperty(_lastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_lastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_createdByProperty, .GetString("CreatedBy"))
                LoadProperty(_createdOnProperty, .GetDateTime("CreatedOn"))
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only list of ActivityInfo items for the current user, filled only by the
    ''' DataPortal_Fetch overloads below.
    ''' </summary>
    Public NotInheritable Class MyActivityInfoList
        Inherits CalvefenReadOnlyListBase(Of MyActivityInfoList, ActivityInfo)

        ''' <summary>
        ''' Created in the constructor and exposed to the base type through the overriding
        ''' CacheProperities property.
        ''' </summary>
        Private _CacheProperties As Core.Cache.CacheRepository

        Friend Overrides ReadOnly Property CacheProperities() As Core.Cache.CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

        ''' <summary>
        ''' Sends the current user, LastRetrievedOn and the ids of every item now in the list, then
        ''' returns each ActivityId the procedure yields. An empty result gives an empty list, never
        ''' Nothing.
        ''' </summary>
        Protected Overrides Function ItemsRemovedFromCache(ByVal LastRetrievedOn As DateTime) As List(Of Integer)
            Dim ids As New List(Of Integer)

            Using con As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command As SqlClient.SqlCommand = con.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[crm].[getActivityIdsRemovedFromCache]"
                    ' Uses the extended timeout, unlike the fetch below, which keeps the command
                    ' default.
                    command.CommandTimeout = Core.Data.Database.DefaultExtendedCommandTimeOut

                    command.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                    command.Parameters.AddWithValue("@LastRetrievalDate", LastRetrievedOn)
                    ' Each item's Id is turned into text and passed with a comma delimiter to
                    ' ToDelimeterSeparatedString, so items with ids 5, 9 and 12 contribute "5",
                    ' "9" and "12".
                    command.Parameters.AddTableParameter("@ActivityIds", Me.ToList.Select(Function(obj As ActivityInfo) obj.Id.ToString).ToDelimeterSeparatedString(","))

                    Using edr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                        While edr.Read
                            ids.Add(edr.GetInteger("ActivityId"))
                        End While
                    End Using

                End Using
            End Using

            Return ids
        End Function

#Region " Constructors "

        Private Sub New()
            ' The repository exists from construction onward, so CacheProperities never returns
            ' Nothing on a built instance.
            _CacheProperties = New Core.Cache.CacheRepository("Activity", Nothing)
        End Sub

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch()

            DataPortal_Fetch(New SingleCriteria(Of MyActivityInfoList, Nullable(Of DateTime))(Nothing))

        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of MyActivityInfoList, Nullable(Of DateTime)))
            ' The list must be writable for Add to work, and per-item change events are suppressed
            ' during the load; both flags are restored after the loop so callers get a read-only
            ' list again.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using con As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command As SqlClient.SqlCommand = con.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[crm].[getActivityInfo]"

                    command.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                    ' Always True for this list; the procedure also receives the current user's
                    ' id.
                    command.Parameters.AddWithValue("@IsUserList", True)

                    If criteria.Value.HasValue Then
                        command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using edr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                        While edr.Read
                            Me.Add(ActivityInfo.GetObject(edr))
                        End While
                    End Using

                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
