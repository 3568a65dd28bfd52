' Defines read-only general-ledger objects and the lists that load them: segments with their
' account type, slimmer segment lookups, segment levels with a pattern built from their edit mask,
' and standing journals with an Active flag worked out at load time. Each list's fetch opens a
' platform connection through the company connection manager and runs one text query whose column
' and table names are filled in by String.Format. It then wraps the reader in an
' ExtendedSafeDataReader and adds one child per row. Each child is built by its GetObject, which
' goes through DataPortal.FetchChild into the child's private Child_Fetch to copy the current row.
' While filling, lists unlock themselves and mute change events, then lock and unmute again. The
' segment level list reads the account separator first, because every item needs it to build its
' pattern.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports System.ComponentModel

Namespace GeneralLedger

#Region " SegmentInfo "

    ''' <summary>
    ''' One segment row as loaded by SegmentInfoList. Its fields are written only in Child_Fetch,
    ''' and the private constructor means instances come only through GetObject.
    ''' </summary>
    <Serializable()> _
    Public Class SegmentInfo
        Inherits CalvefenReadOnlyBase(Of SegmentInfo)

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Overrides the base type's Id and returns the row's SegmentId.
        ''' </summary>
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

        ''' <summary>
        ''' The segment's AccountTypeId. AccountTypeName beside it comes from the joined account
        ''' type row, so it can be null when no account type matches this id.
        ''' </summary>
        Private _AccountType As Integer
        Public ReadOnly Property AccountType() As Integer
            Get
                Return _AccountType
            End Get
        End Property

        ''' <summary>
        ''' Filled from the AccountTypeName alias, which the list query takes from the account
        ''' type's Name column.
        ''' </summary>
        Private _accountTypeName As String
        Public ReadOnly Property AccountTypeName() As String
            Get
                Return _accountTypeName
            End Get
        End Property

        ''' <summary>
        ''' Copied straight from the segment's IsActive column.
        ''' </summary>
        Private _Active As Boolean
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property

#End Region

#Region " Validation Rules "

#End Region

#Region " Authorization Rules "

#End Region

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so callers cannot create an empty instance; the data portal creates it during
        ''' FetchChild.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Factory method. Loads a <see cref="SegmentInfo" /> object from the given SafeDataReader.
        ''' </summary>
        ''' <param name="dr">The SafeDataReader to use.</param>
        ''' <returns>A <see cref="SegmentInfo" /> object.</returns>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SegmentInfo

            ' FetchChild creates the object and calls the private Child_Fetch with this reader.
            ' The caller's loop has already positioned the reader on the row to copy.
            Return DataPortal.FetchChild(Of SegmentInfo)(dr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="SegmentInfo" /> object from the given SafeDataReader.
        ''' </summary>
        ''' <param name="dr">The SafeDataReader to use.</param>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            ' Reads only the current row. The column names must match the SELECT in
            ' SegmentInfoList, including the AccountTypeName alias; renaming a column there
            ' without changing it here breaks the load.
            With dr
                _Id = .GetInteger("SegmentId")
                _Code = .GetString("SegmentCode")
                _Description = .GetString("SegmentDescription")
                _AccountType = .GetInteger("AccountTypeId")
                _accountTypeName = .GetString("AccountTypeName")
                _Active = .GetBoolean("IsActive")
            End With

        End Sub

#End Region

    End Class

#End Region

#Region " SegmentInfoList "

    ''' <summary>
    ''' Read-only list of SegmentInfo for one segment level, filled from the segment table
    ''' left-joined to account types.
    ''' </summary>
    <Serializable()> _
    Public Class SegmentInfoList
        Inherits CalvefenReadOnlyListBase(Of SegmentInfoList, SegmentInfo)

#Region " Constructors "

        ''' <summary>
        ''' Private so the list is only built by the data portal through GetList or GetListAsync.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Synchronous loader. The level is wrapped in a SingleCriteria, and the data portal routes
        ''' it to the DataPortal_Fetch overload that takes that criteria type.
        ''' </summary>
        Public Shared Function GetList(ByVal SegmentLevel As Segment.SegmentPriorityLevel) As SegmentInfoList

            Return DataPortal.Fetch(Of SegmentInfoList)(New SingleCriteria(Of SegmentInfoList, Segment.SegmentPriorityLevel)(SegmentLevel))

        End Function

        ''' <summary>
        ''' Asynchronous form of GetList. The call returns at once, and the filled list or the error
        ''' arrives later in the callback's DataPortalResult.
        ''' </summary>
        Public Shared Sub GetListAsync(ByVal SegmentLevel As Segment.SegmentPriorityLevel, ByVal callback As EventHandler(Of Csla.DataPortalResult(Of SegmentInfoList)))

            Dim criteria As New SingleCriteria(Of SegmentInfoList, Segment.SegmentPriorityLevel)(SegmentLevel)
            DataPortal.BeginFetch(Of SegmentInfoList)(criteria, callback)

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads all <see cref="SegmentInfoList" /> objects.
        ''' </summary>
        Private Shadows Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SegmentInfoList, Segment.SegmentPriorityLevel))
            ' The list is read-only once loaded, so it must be opened before Add. Events are muted
            ' so that no list-changed event fires for each added row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' Both Using blocks must close before the list is relocked, so the reader and command
            ' are gone before the flags are restored.
            Using ctx As ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' The placeholders only insert fixed column and table names; the level itself
                    ' goes in as a parameter. The LEFT OUTER JOIN keeps segments whose
                    ' AccountTypeId matches no account type, with AccountTypeName then null. The
                    ' WHERE keeps only segments of the requested level.
                    cmd.CommandText = String.Format("SELECT S.{0}, S.{1}, S.{2}, S.{3}, AT.{4} AS AccountTypeName, S.{5} " & _
                                                    "FROM {6} S LEFT OUTER JOIN {7} AT ON AT.{8} = S.{3} " & _
                                                    "WHERE S.{9} = @SegmentLevelId", _
                                                    "SegmentId", "SegmentCode", _
                                                    "SegmentDescription", "AccountTypeId", _
                                                    "Name", "IsActive", _
                                                    "[gl].[Segment]", "[gl].[AccountType]", _
                                                    "AccountTypeId", "SegmentLevelId")

                    ' The enum is sent as its underlying integer. For example, a level whose value
                    ' is 2 matches rows with SegmentLevelId 2.
                    cmd.Parameters.AddWithValue("@SegmentLevelId", Convert.ToInt32(criteria.Value))

                    ' Each Read moves one row ahead, and GetObject copies that row into a new item
                    ' before the next Read. A query with no rows leaves the list empty.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(SegmentInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Restores the read-only state and events once every row has been added.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region


    End Class

#End Region

#Region " SegmentLookupInfo "

    ''' <summary>
    ''' Lean segment view without account type data, exposed through the IWebLookupInfo members Id,
    ''' Code, Description and Active.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SegmentLookupInfo
        Inherits CalvefenReadOnlyBase(Of SegmentLookupInfo)
        Implements IWebLookupInfo

#Region " Business Methods "

#Region " Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer Implements IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String Implements IWebLookupInfo.Code
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String Implements IWebLookupInfo.Description
            Get
                Return _Description
            End Get
        End Property

        Private _Active As Boolean
        Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
            Get
                Return _Active
            End Get
        End Property

#End Region

#Region " Validation Rules "

#End Region

#Region " Authorization Rules "

#End Region

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so instances come only from GetObject during a list fetch.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Factory method. Loads a <see cref="SegmentLookupInfo" /> object from the given SafeDataReader.
        ''' </summary>
        ''' <param name="dr">The SafeDataReader to use.</param>
        ''' <returns>A <see cref="SegmentLookupInfo" /> object.</returns>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SegmentLookupInfo

            ' Same child-loading path as SegmentInfo: FetchChild calls Child_Fetch on the current
            ' reader row.
            Return DataPortal.FetchChild(Of SegmentLookupInfo)(dr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="SegmentLookupInfo" /> object from the given SafeDataReader.
        ''' </summary>
        ''' <param name="dr">The SafeDataReader to use.</param>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            ' The columns must match the SELECT in SegmentLookupInfoList; this type reads no
            ' account type columns.
            With dr
                _Id = .GetInteger("SegmentId")
                _Code = .GetString("SegmentCode")
                _Description = .GetString("SegmentDescription")
                _Active = .GetBoolean("IsActive")
            End With

        End Sub

#End Region

    End Class

#End Region

#Region " SegmentLookupInfoList "

    ''' <summary>
    ''' Lookup list of one level's segments, read from the segment table alone with no join, so each
    ''' row is one segment.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SegmentLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of SegmentLookupInfoList, SegmentLookupInfo)

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' This list has only a synchronous loader. The level travels as SingleCriteria to
        ''' DataPortal_Fetch.
        ''' </summary>
        Public Shared Function GetList(ByVal SegmentLevel As Segment.SegmentPriorityLevel) As SegmentLookupInfoList

            Return DataPortal.Fetch(Of SegmentLookupInfoList)(New SingleCriteria(Of SegmentLookupInfoList, Segment.SegmentPriorityLevel)(SegmentLevel))

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads all <see cref="SegmentLookupInfoList" /> objects.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SegmentLookupInfoList, Segment.SegmentPriorityLevel))
            ' Opened for Add and muted during the load, as in SegmentInfoList.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx As ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Uses the same level filter as SegmentInfoList, but it selects only the four
                    ' columns SegmentLookupInfo reads.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} " & _
                                                    "FROM {4} " & _
                                                    "WHERE {5} = @SegmentLevelId", _
                                                    "SegmentId", "SegmentCode", _
                                                    "SegmentDescription", "IsActive", _
                                                    "[gl].[Segment]", "SegmentLevelId")

                    ' The level enum is converted to its integer value to match SegmentLevelId.
                    cmd.Parameters.AddWithValue("@SegmentLevelId", Convert.ToInt32(criteria.Value))

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(SegmentLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Relocks the list and re-enables events after the last row.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region

#Region " SegmentOptionInfo "

    ''' <summary>
    ''' One segment level: its name, edit mask, required flag and sort order. It also holds a
    ''' regular expression built in Child_Fetch from the mask and the account separator.
    ''' </summary>
    <Serializable()> _
    Public Class SegmentOptionInfo
        Inherits CalvefenReadOnlyBase(Of SegmentOptionInfo)

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Id and Level both come from SegmentLevelId, which lets SegmentOptionInfoList.GetItem
        ''' match on Id against a level's integer value.
        ''' </summary>
        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        ''' <summary>
        ''' Raw mask from SegmentMask. In RegEx, its A, 0 and # characters become letter, digit and
        ''' wider character classes, and other characters are copied as they are.
        ''' </summary>
        Private _EditMask As String
        Public ReadOnly Property EditMask() As String
            Get
                Return _EditMask
            End Get
        End Property

        ''' <summary>
        ''' Pattern text built from EditMask in Child_Fetch; no ^ or $ anchors are added to it.
        ''' </summary>
        Private _RegEx As String
        Public ReadOnly Property RegEx() As String
            Get
                Return _RegEx
            End Get
        End Property

        Private _level As Segment.SegmentPriorityLevel
        Public ReadOnly Property Level() As Segment.SegmentPriorityLevel
            Get
                Return _level
            End Get
        End Property

        ''' <summary>
        ''' Active has no column of its own; it is True exactly when EditMask is not empty.
        ''' </summary>
        Private _Active As Boolean
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property

        Private _Required As Boolean
        Public ReadOnly Property Required() As Boolean
            Get
                Return _Required
            End Get
        End Property

        ''' <summary>
        ''' SortOrder is read from the row; the list itself keeps rows in reader order and does not
        ''' sort by it.
        ''' </summary>
        Private _sortOrder As Integer
        Public ReadOnly Property SortOrder() As Integer
            Get
                Return _sortOrder
            End Get
        End Property

#End Region

#Region " Validation Rules "

#End Region

#Region " Authorization Rules "

#End Region

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Factory method. Loads a <see cref="SegmentOptionInfo" /> object from the given SafeDataReader.
        ''' </summary>
        ''' <param name="dr">The SafeDataReader to use.</param>
        ''' <returns>A <see cref="SegmentOptionInfo" /> object.</returns>
        Public Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal separator As String) As SegmentOptionInfo

            ' The separator is passed to Child_Fetch because the class used for # depends on it.
            Return DataPortal.FetchChild(Of SegmentOptionInfo)(dr, separator)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="SegmentOptionInfo" /> object from the given SafeDataReader.
        ''' </summary>
        ''' <param name="dr">The SafeDataReader to use.</param>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader, ByVal separator As String)

            With dr
                _Id = .GetInteger("SegmentLevelId")
                _Description = .GetString("SegmentName")
                _EditMask = .GetString("SegmentMask")
                _Required = .GetBoolean("SegmentRequired")
                ' The same SegmentLevelId column is cast to the level enum, so Id and Level always
                ' agree.
                _level = CType(.GetInteger("SegmentLevelId"), Segment.SegmentPriorityLevel)
                ' A level with an empty mask gets Active False.
                _Active = Not String.IsNullOrEmpty(_EditMask)
                _sortOrder = .GetInteger("SortOrder")
            End With

            ' Order matters here: A and 0 are replaced before #, because the # class itself
            ' contains A and 0 and would otherwise be rewritten again. For example, mask AA00
            ' becomes [A-Za-z][A-Za-z][0-9][0-9].
            Me._RegEx = Me._EditMask
            Me._RegEx = Me._RegEx.Replace("A", "[A-Za-z]")
            Me._RegEx = Me._RegEx.Replace("0", "[0-9]")
            ' With no separator, or only whitespace, # allows letters, digits, hyphen, backslash,
            ' comma and >.
            If String.IsNullOrWhiteSpace(separator) = True Then
                Me._RegEx = Me._RegEx.Replace("#", "[A-Za-z0-9\-\\,>]")
            ElseIf String.IsNullOrWhiteSpace(separator) = False Then
                ' Otherwise the separator's text is removed from the # class, so a # position
                ' cannot match it; a hyphen is removed in its escaped form \-. For example,
                ' separator , gives [A-Za-z0-9\-\\>] and separator - gives [A-Za-z0-9\\,>]. A
                ' separator that is not in the class, such as ., leaves the class unchanged.
                Me._RegEx = Me._RegEx.Replace("#", "[A-Za-z0-9\-\\,>]".Replace(If(separator = "-", "\-", separator), ""))
            End If


        End Sub

#End Region

    End Class

#End Region

#Region " SegmentOptionInfoList "

    ''' <summary>
    ''' All segment levels, plus the account separator they were built with. The separator is read
    ''' once per fetch and shared by every item.
    ''' </summary>
    <Serializable()> _
    Public Class SegmentOptionInfoList
        Inherits CalvefenReadOnlyListBase(Of SegmentOptionInfoList, SegmentOptionInfo)

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Linear search comparing each item's Id, which is its SegmentLevelId, with the level's
        ''' integer value. It returns Nothing when that level was not loaded, for example after a
        ''' date-filtered fetch.
        ''' </summary>
        Public Function GetItem(ByVal SegmentLevel As Segment.SegmentPriorityLevel) As SegmentOptionInfo

            For Each child As SegmentOptionInfo In Me
                If child.Id = Convert.ToInt32(SegmentLevel) Then
                    Return child
                End If
            Next
            Return Nothing

        End Function

        ''' <summary>
        ''' Cache settings named AccountSettings with a Nothing second argument, returned through
        ''' the overridden CacheProperities member of the base list.
        ''' </summary>
        Private _CacheProperties As New CacheRepository("AccountSettings", Nothing)
        Friend Overrides ReadOnly Property CacheProperities As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

        ''' <summary>
        ''' Set during fetch before any item is created. It is Nothing when the settings table has
        ''' no row, a null value or a non-string value.
        ''' </summary>
        Private _separator As String
        Public ReadOnly Property Separator As String
            Get
                Return _separator
            End Get
        End Property

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads all <see cref="SegmentOptionInfoList" /> objects.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            ' The parameterless fetch passes a null date, which skips the LastModifiedOn filter
            ' and loads every level.
            Me.DataPortal_Fetch(New Csla.SingleCriteria(Of SegmentOptionInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As Csla.SingleCriteria(Of SegmentOptionInfoList, Date?))
            ' Opened for Add and muted while filling, as in the other lists.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx As ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Must run before the level query, because each item's pattern needs the
                    ' separator. ExecuteScalar returns the first column of the first row and
                    ' ignores any further rows.
                    cmd.CommandText = String.Format("SELECT {0} FROM {1}", _
                                                    "SegmentSeparator", _
                                                    "[gl].[AccountSettings]")
                    ' TryCast turns a DBNull or missing result into Nothing instead of throwing.
                    Me._separator = TryCast(cmd.ExecuteScalar(), String)
                End Using

                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' The base query selects every level. A date criterion appends a filter below.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}, {4} FROM {5}", _
                                                    "SegmentLevelId", _
                                                    "SegmentName", _
                                                    "SegmentMask", _
                                                    "SegmentRequired", _
                                                    "SortOrder", _
                                                    "[gl].[SegmentLevel]")

                    ' When a date is given, only levels changed on or after it are loaded, with
                    ' the date sent as a parameter.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format("WHERE {0} >= @LastRetrievalDate", _
                                                            "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            ' Every item receives the same separator value, so all patterns in one
                            ' list are built against one separator.
                            Me.Add(SegmentOptionInfo.GetObject(dr, Me.Separator))
                        End While
                    End Using
                End Using
            End Using
            ' Relocks and re-enables events after the load.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region

#Region " StandingJournalInfo "

    ''' <summary>
    ''' Summary of one standing journal, stored in managed properties instead of private fields. It
    ''' carries display strings for the schedule and expiry method and an Active flag computed while
    ''' loading.
    ''' </summary>
    <Serializable()> _
    Public Class StandingJournalInfo
        Inherits CalvefenReadOnlyBase(Of StandingJournalInfo)

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Registering with the lambda ties each PropertyInfo to its property. Reads go through
        ''' GetProperty, and values are written only through LoadProperty in Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return MyBase.GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StandingJournalNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StandingJournalNumber)
        Public ReadOnly Property StandingJournalNumber As String
            Get
                Return MyBase.GetProperty(_StandingJournalNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return MyBase.GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ScheduleIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ScheduleId)
        Public ReadOnly Property ScheduleId As Integer
            Get
                Return MyBase.GetProperty(_ScheduleIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Display text built as the schedule code followed by its description in parentheses; for
        ''' example, code M1 and description Monthly give M1 (Monthly).
        ''' </summary>
        Private Shared ReadOnly _ScheduleProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Schedule)
        Public ReadOnly Property Schedule As String
            Get
                Return MyBase.GetProperty(_ScheduleProperty)
            End Get
        End Property

        Private Shared ReadOnly _NextDueOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.NextDueOn)
        Public ReadOnly Property NextDueOn As Date
            Get
                Return MyBase.GetProperty(_NextDueOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public ReadOnly Property StartDate As Date
            Get
                Return MyBase.GetProperty(_StartDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the enum name passed through ToFriendlyName as a string, not the enum value
        ''' itself.
        ''' </summary>
        Private Shared ReadOnly _ExpiryMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExpiryMethod)
        Public ReadOnly Property ExpiryMethod As String
            Get
                Return MyBase.GetProperty(_ExpiryMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' No column backs this; Child_Fetch derives it from the expiry method.
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active As Boolean
            Get
                Return MyBase.GetProperty(_ActiveProperty)
            End Get
        End Property

#End Region

#Region " Validation Rules "

#End Region

#Region " Authorization Rules "

#End Region

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so instances exist only through GetObject.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Factory method. Loads a <see cref="StandingJournalInfo" /> object from the given SafeDataReader.
        ''' </summary>
        ''' <param name="dr">The SafeDataReader to use.</param>
        ''' <returns>A <see cref="StandingJournalInfo" /> object.</returns>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As StandingJournalInfo

            ' FetchChild runs Child_Fetch on the current row of the list's reader.
            Return DataPortal.FetchChild(Of StandingJournalInfo)(dr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="StandingJournalInfo" /> object from the given SafeDataReader.
        ''' </summary>
        ''' <param name="edr">The SafeDataReader to use.</param>
        Private Sub Child_Fetch(ByVal edr As Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader)

            With edr
                LoadProperty(_IdProperty, .GetInteger("StandingJournalId"))
                LoadProperty(_StandingJournalNumberProperty, .GetString("StandingJournalNumber"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' The enum is kept in a local because it drives both the display string and the
                ' Active rule below.
                Dim journalExpiryMethod As Core.Enumerations.ExpiryMethod = .GetEnum(Of Core.Enumerations.ExpiryMethod)("ExpiryMethodId")
                LoadProperty(_ExpiryMethodProperty, journalExpiryMethod.ToString.ToFriendlyName)
                LoadProperty(_NextDueOnProperty, .GetDateTime("NextDueOn"))
                LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
                ' ScheduleId comes from the journal row. Schedule text comes from the left-joined
                ' schedule row, so it has no matching data when the id finds no schedule.
                LoadProperty(_ScheduleIdProperty, .GetInteger("ScheduleId"))
                LoadProperty(_ScheduleProperty, String.Format("{0} ({1})", .GetString("ScheduleCode"), .GetString("ScheduleDescription")))

                ' Never: always active. ExpiryDate: active only while the SystemDate from
                ' UserDefaultManager is strictly before ExpiryDate, so a journal is already
                ' inactive once that moment is reached. Occurrences: active while
                ' RemainingOccurrences is above zero; 1 is active, 0 is not. Any other method
                ' matches no case and leaves Active at the Boolean default, False.
                Select Case journalExpiryMethod
                    Case Core.Enumerations.ExpiryMethod.Never
                        LoadProperty(_ActiveProperty, True)
                    Case Core.Enumerations.ExpiryMethod.ExpiryDate
                        LoadProperty(_ActiveProperty, UserDefaultManager.GetManager.CM.SystemDate < .GetDateTime("ExpiryDate"))
                    Case Core.Enumerations.ExpiryMethod.Occurrences
                        LoadProperty(_ActiveProperty, .GetInteger("RemainingOccurrences") > 0)
                End Select

            End With

        End Sub

#End Region

    End Class

#End Region

#Region " StandingJournalInfoList "

    ''' <summary>
    ''' All standing journals with no filter, each left-joined to its schedule for the code and
    ''' description.
    ''' </summary>
    <Serializable()> _
    Public Class StandingJournalInfoList
        Inherits CalvefenReadOnlyListBase(Of StandingJournalInfoList, StandingJournalInfo)

#Region " Constructors "

        ''' <summary>
        ''' Private, so the list comes only from the data portal fetch.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Business Methods "

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads all <see cref="StandingJournalInfoList" /> objects.
        ''' </summary>
        Private Shadows Sub DataPortal_Fetch()
            ' Opened for Add and muted during the load.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx As ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Description appears twice: the journal's stays Description, while the
                    ' schedule's is aliased ScheduleDescription and its Code is aliased
                    ' ScheduleCode. ExpiryDate and RemainingOccurrences are selected only for
                    ' StandingJournalInfo's Active rule. The LEFT OUTER JOIN keeps journals that
                    ' have no matching schedule.
                    cmd.CommandText = String.Format("SELECT SJ.{0}, SJ.{1}, SJ.{2}, SJ.{3}, SJ.{4}, SJ.{5}, SJ.{6}, SJ.{7}, SJ.{8}, " &
                                                              "S.{9} AS ScheduleCode, S.{10} AS ScheduleDescription " &
                                                    "FROM {11} SJ LEFT OUTER JOIN {12} S ON S.{13} = SJ.{6}",
                                                    "StandingJournalId", "StandingJournalNumber", "Description",
                                                    "ExpiryMethodId", "NextDueOn", "StartDate",
                                                    "ScheduleId", "ExpiryDate", "RemainingOccurrences",
                                                    "Code", "Description",
                                                    "[gl].[StandingJournal]", "[cm].[Schedule]", "ScheduleId")

                    ' Adds one StandingJournalInfo per row; an empty table gives an empty list.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(StandingJournalInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Relocks the list and re-enables events.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region

End Namespace
