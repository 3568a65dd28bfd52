' Loads staff members into a read-only lookup list for combo and checked-list controls, and the
' list always starts with a "(None)" entry. Each fetch path in StaffLookupInfoList first adds the
' placeholder from StaffLookupInfo.NewObject. It then queries the staff table and turns each row
' into an item through GetObject and Child_Fetch. GetFilteredList takes a column name, checks it
' against a plain-identifier pattern and keeps only rows where that column equals True. The list
' is writable and silent only while it is being filled.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.Common

    ''' <summary>
    ''' Read-only and cached list of Staff
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class StaffLookupInfo
        Inherits CalvefenReadOnlyBase(Of StaffLookupInfo)
        Implements IComboCheckedList

#Region "Business Properties"
        Private _Id As Integer
        Private _Code As String
        Private _Description As String
#End Region

#Region "Factory Methods"

        Private Sub New()
            'prevent direct creation
        End Sub

        ''' <summary>
        ''' The Id of -1 and the "(None)" text mark the empty choice. It is built directly rather
        ''' than through the data portal, so no reader is involved.
        ''' </summary>
        Friend Shared Function NewObject() As StaffLookupInfo
            Dim staff As New StaffLookupInfo

            staff._Id = -1
            staff._Code = "(None)"
            staff._Description = "(None)"

            Return staff
        End Function

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As StaffLookupInfo
            ' FetchChild runs Child_Fetch against the current row of the reader.
            Return DataPortal.FetchChild(Of StaffLookupInfo)(dr)
        End Function

#End Region

#Region "DataPortal Code"

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("StaffId")
                _Code = .GetString("Code")
                ' The description joins the first and last name with one space, so a row with
                ' first name X and last name Y shows as "X Y".
                _Description = String.Format("{0} {1}", .GetString("FirstName"), .GetString("LastName"))
            End With
        End Sub

#End Region

#Region "IComboCheckedList Implementation"

        Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
            Get
                Return _Description
            End Get
        End Property

        ''' <summary>
        ''' Every staff item reports as active, including the placeholder.
        ''' </summary>
        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return True
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Read-only and cached list of Staff
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class StaffLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of StaffLookupInfoList, StaffLookupInfo)

#Region "Factory Methods"

        Private Sub New()
            'prevent direct creation
        End Sub

        ''' <summary>
        ''' activeType is a column name, not a value: the fetch puts it into the WHERE clause and
        ''' compares that column with True.
        ''' </summary>
        Public Shared Function GetFilteredList(activeType As String) As StaffLookupInfoList
            Return DataPortal.Fetch(Of StaffLookupInfoList)(New SingleCriteria(Of StaffLookupInfoList, String)(activeType))
        End Function

        Private Overloads Sub DataPortal_Fetch()
            ' This class will handle All matching 
            ' filters in various ways 
            IsReadOnly = False
            RaiseListChangedEvents = False
            ' Added before any database row, so it is always item zero and the list holds at least
            ' this entry even when the query returns nothing.
            Add(StaffLookupInfo.NewObject())
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0},{1},{2},
                                    {3}, {4} FROM {5}",
                                    "StaffId",
                                    "Code",
                                    "LastName",
                                    "FirstName",
                                    "JobActive",
                                    "[cm].[Staff]")

                    ' Rows come in server order after the placeholder, since no ORDER BY is given.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While dr.Read()
                            Add(StaffLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Runs for GetFilteredList. The column name is checked before the list is unlocked, so a
        ''' rejected name leaves the list untouched.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of StaffLookupInfoList, String))
            ' The filter column name cannot be passed as a parameter, so only plain column names are accepted
            If Not Text.RegularExpressions.Regex.IsMatch(If(criteria.Value, String.Empty), "^\[?[A-Za-z_][A-Za-z0-9_]*\]?$") Then
                ' A null value is turned into an empty string before matching, and an empty string
                ' fails the pattern, so null also ends here. Names like JobActive or [JobActive]
                ' pass, while names with spaces, dots or other punctuation are rejected.
                Throw New ArgumentException("Invalid filter column name.", "criteria")
            End If
            ' This class will handle All matching 
            ' filters in various ways 
            IsReadOnly = False
            RaiseListChangedEvents = False
            ' The placeholder goes first here too, as in the unfiltered fetch.
            Add(StaffLookupInfo.NewObject())
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' The checked name is inserted as text because a column cannot be a parameter.
                    ' Only the compared value is passed as a parameter.
                    cmd.CommandText = String.Format("SELECT {0},{1},{2},
                                     {3}, {4} FROM {5} WHERE {6} = @Value",
                                     "StaffId",
                                     "Code",
                                     "LastName",
                                     "FirstName",
                                     "JobActive",
                                     "[cm].[Staff]",
                                     criteria.Value)

                    ' The compared value is always True, so passing "JobActive" returns only staff
                    ' whose JobActive is set.
                    cmd.Parameters.AddWithValue("@Value", True)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While dr.Read()
                            Add(StaffLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Locks the list and turns notifications back on once the reader and connection are
            ' disposed.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
