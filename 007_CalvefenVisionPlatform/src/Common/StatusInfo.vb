' Defines read-only status objects and the lists that load them from [cm].[Status]. Each list's
' DataPortal_Fetch selects every row, or only rows modified on or after a given date. For each row
' read, it passes the positioned reader to the child's GetObject, whose Child_Fetch copies that
' row's columns into private fields. StatusInfo carries just the row values. StatusLookupInfo adds
' the ILookupInfo and IComboCheckedList members and a list of case file category ids, fetched with
' one extra query per case-file-active row, plus a synthetic "all" entry built without the
' database. The lists are unlocked only while being filled.
#Region " Imports "

Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Reporting

#End Region

Namespace Common

    ''' <summary>
    ''' Plain-field snapshot of one status row; values are set once in Child_Fetch and there are no
    ''' setters.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class StatusInfo : Inherits CalvefenReadOnlyBase(Of StatusInfo)

#Region " Business Properties & Methods "

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return Me._Id
            End Get
        End Property

        Public ReadOnly Property Code() As String
            Get
                Return Me._Code
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return Me._Description
            End Get
        End Property

        Public ReadOnly Property OpenStatus() As OpenStatus
            Get
                Return Me._OpenStatus
            End Get
        End Property

        Public ReadOnly Property CaseFileActive() As Boolean
            Get
                Return Me._CaseFileActive
            End Get
        End Property

        Public ReadOnly Property ActivityActive() As Boolean
            Get
                Return Me._ActivityActive
            End Get
        End Property

        Public ReadOnly Property JobActive() As Boolean
            Get
                Return Me._JobActive
            End Get
        End Property

        Public ReadOnly Property ServiceActive() As Boolean
            Get
                Return Me._ServiceActive
            End Get
        End Property
#End Region

#End Region

#Region " Private Fields "

        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _OpenStatus As OpenStatus
        Private _CaseFileActive As Boolean
        Private _ActivityActive As Boolean
        Private _JobActive As Boolean
        Private _ServiceActive As Boolean

#End Region

#Region " Constructors "

        Private Sub New()
            ' Require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend so only code in this assembly, such as StatusInfoList, passes in a reader that is
        ''' already positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As StatusInfo
            Return DataPortal.FetchChild(Of StatusInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Copies the reader's current row without calling Read, so the caller controls iteration;
        ''' column names must stay in step with [cm].[Status].
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                Me._Id = .GetInteger("StatusId")
                Me._Code = .GetString("Code")
                Me._Description = .GetString("Description")
                Me._OpenStatus = .GetEnum(Of OpenStatus)("OpenStatusId")
                Me._JobActive = .GetBoolean("JobActive")
                Me._CaseFileActive = .GetBoolean("CaseFileActive")
                Me._ActivityActive = .GetBoolean("ActivityActive")
                Me._ServiceActive = .GetBoolean("ServiceActive")

            End With

        End Sub

#End Region

    End Class


    ''' <summary>
    ''' Read-only collection of StatusInfo, locked again after loading so callers cannot add or
    ''' remove items.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class StatusInfoList : Inherits CalvefenReadOnlyListBase(Of StatusInfoList, StatusInfo)

#Region " Constructors "

        Private Sub New()
            ' Require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Delegates with a Nothing date, which means every row is loaded.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            Me.DataPortal_Fetch(New SingleCriteria(Of StatusInfoList, Date?)(Nothing))
        End Sub

        ''' <summary>
        ''' With a date, only rows whose LastModifiedOn is on or after it come back, letting a
        ''' caller reload just the statuses changed since a previous retrieval.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StatusInfoList, Date?))

            ' The read-only base list refuses Add while IsReadOnly is True, so it is lifted for
            ' the fill; list-changed events are muted so bound controls do not react to every
            ' added item.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using CMgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = CMgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0}", "[cm].[Status]")

                    ' The date goes in as a parameter; only the fixed column name is formatted
                    ' into the command text.
                    If criteria.Value.HasValue Then

                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    End If

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With edr
                            ' One StatusInfo per row, in whatever order the unordered SELECT
                            ' returns.
                            Do While .Read
                                Me.Add(StatusInfo.GetObject(edr))
                            Loop
                        End With
                    End Using

                End Using

            End Using

            ' Locks the list and restores notifications once loading is complete.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Status entry for lookups and checked combo lists; besides the row values it carries the case
    ''' file categories that apply to the status.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class StatusLookupInfo : Inherits CalvefenReadOnlyBase(Of StatusLookupInfo)
        Implements ILookupInfo, IComboCheckedList

#Region " Business Properties & Methods "

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IComboCheckedList.Id
            Get
                Return Me._Id
            End Get
        End Property

        Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IComboCheckedList.Code
            Get
                Return Me._Code
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IComboCheckedList.Description
            Get
                Return Me._Description
            End Get
        End Property

        Public ReadOnly Property OpenStatus() As OpenStatus
            Get
                Return Me._OpenStatus
            End Get
        End Property

        Public ReadOnly Property CaseFileActive() As Boolean
            Get
                Return Me._CaseFileActive
            End Get
        End Property

        Public ReadOnly Property ActivityActive() As Boolean
            Get
                Return Me._ActivityActive
            End Get
        End Property

        Public ReadOnly Property JobActive() As Boolean
            Get
                Return Me._JobActive
            End Get
        End Property

        ''' <summary>
        ''' IComboCheckedList.Active is backed by ServiceActive; the job, case file and activity
        ''' flags play no part in it.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return Me._ServiceActive
            End Get
        End Property

        Public ReadOnly Property CaseCategories() As List(Of Integer)
            Get
                Return Me._CaseCategories
            End Get
        End Property

#End Region

#End Region

#Region " Private Fields "

        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _OpenStatus As OpenStatus
        Private _CaseFileActive As Boolean
        Private _ActivityActive As Boolean
        Private _JobActive As Boolean
        Private _ServiceActive As Boolean
        ''' <summary>
        ''' Starts as an empty list, so CaseCategories is not Nothing for statuses that are not
        ''' case-file active (no query runs for them) or for the GetAllObject entry.
        ''' </summary>
        Private _CaseCategories As List(Of Integer) = New List(Of Integer)

#End Region

#Region " Constructors "

        Private Sub New()
            ' Require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As StatusLookupInfo
            Return DataPortal.FetchChild(Of StatusLookupInfo)(dr)
        End Function

        ''' <summary>
        ''' Builds an entry that is not read from the database: id -1, code "0", every active flag
        ''' True, OpenStatus at its default and no categories.
        ''' </summary>
        Public Shared Function GetAllObject() As StatusLookupInfo
            Return New StatusLookupInfo(-1, "0", "All Status Codes")
        End Function

        ''' <summary>
        ''' Used only by GetAllObject; sets the identifying values and switches on all four active
        ''' flags.
        ''' </summary>
        Private Sub New(ByVal id As Integer, ByVal code As String, ByVal description As String)
            Me._Id = id
            Me._Code = code
            Me._Description = description
            Me._JobActive = True
            Me._ActivityActive = True
            Me._CaseFileActive = True
            Me._ServiceActive = True
        End Sub

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                'Basic
                Me._Id = .GetInteger("StatusId")
                Me._Code = .GetString("Code")
                Me._Description = .GetString("Description")
                Me._OpenStatus = .GetEnum(Of OpenStatus)("OpenStatusId")
                Me._JobActive = .GetBoolean("JobActive")
                Me._CaseFileActive = .GetBoolean("CaseFileActive")
                Me._ActivityActive = .GetBoolean("ActivityActive")
                Me._ServiceActive = .GetBoolean("ServiceActive")
                ' The category query runs only for case-file-active statuses, one extra database
                ' round trip per such row while the list's reader is still open.
                If Me._CaseFileActive Then
                    ' Same query as StatusDetailInfo.CaseFileCategories: explicit pairs from
                    ' CasefileCategoryStatus plus, for case-file-active statuses, every category
                    ' absent from that table, joined into one comma list. E.g. a result of "3,8"
                    ' is split and converted to {3, 8}; a NULL result skips the chain through the
                    ' null-conditional operator.
                    Me._CaseCategories = ScalarCommand.Execute(Of String)(String.Format("SELECT STUFF((SELECT DISTINCT ',' + CONVERT(NVARCHAR(10), CasefileCategoryId) FROM (SELECT CasefileCategoryId, StatusId FROM [crm].[CasefileCategoryStatus] CCS
                                                                  UNION ALL
                                                                  SELECT CasefileCategoryId, StatusId
                                                                  FROM [cm].[status] S
																		                              CROSS APPLY [crm].[CasefileCategory] CFC
                                                                  WHERE S.CaseFileActive = 1 AND 
                                                                  CasefileCategoryId NOT IN (SELECT CasefileCategoryId FROM [crm].[CasefileCategoryStatus])) TBL WHERE StatusId = {0} FOR XML PATH('')),1,1,'')", Me.Id))?.Split(Convert.ToChar(",")).ToList.ConvertAll(Of Integer)(Function(obj) Convert.ToInt32(obj)).ToList()
                    ' No categories for this status leaves Nothing here, so the field is reset to
                    ' an empty list to keep the property non-null.
                    If Me._CaseCategories Is Nothing Then Me._CaseCategories = New List(Of Integer)
                End If
            End With

        End Sub

#End Region

    End Class


    ''' <summary>
    ''' Read-only collection of StatusLookupInfo loaded the same way as StatusInfoList; its fetch
    ''' adds only database rows, never the GetAllObject entry.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class StatusLookupInfoList : Inherits CalvefenReadOnlyListBase(Of StatusLookupInfoList, StatusLookupInfo)

#Region " Constructors "

        Private Sub New()
            ' Disable default ctor & require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            Me.DataPortal_Fetch(New SingleCriteria(Of StatusLookupInfoList, Date?)(Nothing))
        End Sub

        ''' <summary>
        ''' Same date filter as StatusInfoList: Nothing loads every row, a value restricts to
        ''' LastModifiedOn on or after it.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StatusLookupInfoList, Date?))

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using CMgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = CMgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0}", "[cm].[Status]")

                    If criteria.Value.HasValue Then

                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    End If

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With edr
                            Do While .Read
                                ' Each case-file-active row triggers its own category query inside
                                ' GetObject, so load time grows with the number of such statuses.
                                Me.Add(StatusLookupInfo.GetObject(edr))
                            Loop
                        End With
                    End Using

                End Using
            End Using
            ' Re-locks the list and restores change notifications after the last row.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class
End Namespace
