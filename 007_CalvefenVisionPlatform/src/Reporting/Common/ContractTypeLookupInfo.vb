' Reads contract types from the platform database into a read-only list of lookup items for combo
' and checked-list controls. ContractTypeLookupInfoList builds the query and can limit it to rows
' modified on or after a given date. It passes the reader for each row to
' ContractTypeLookupInfo.GetObject, whose Child_Fetch fills the private fields behind the
' IComboCheckedList properties. The list is writable and silent only while rows are being added.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.Common

    ''' <summary>
    ''' Read-only and cached list of ContractTypes
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ContractTypeLookupInfo :
        Inherits CalvefenReadOnlyBase(Of ContractTypeLookupInfo) : Implements IComboCheckedList

#Region "Business Properties"

        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _Active As Boolean
#End Region

#Region "Factory Methods"

        Private Sub New()
            'prevent direct creation
        End Sub

        ''' <summary>
        ''' Must be called with the reader on a current row, because FetchChild runs Child_Fetch
        ''' against it.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As ContractTypeLookupInfo
            Return DataPortal.FetchChild(Of ContractTypeLookupInfo)(dr)
        End Function

#End Region

#Region "DataPortal Code"

        ''' <summary>
        ''' The query selects every column, so this needs ContractTypeId, Code, Description and
        ''' IsActive to be among them. Any extra columns are ignored.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("ContractTypeId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

#Region "IComboCheckedList Implementation"

        ''' <summary>
        ''' One field serves both the base class Id override and the interface member.
        ''' </summary>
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

        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return _Active
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Read-only and cached list of ContractType
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ContractTypeLookupInfoList :
        Inherits CalvefenReadOnlyListBase(Of ContractTypeLookupInfoList, ContractTypeLookupInfo)

#Region "Factory Methods"

        Private Sub New()
            'prevent direct creation
        End Sub

        ''' <summary>
        ''' A Nothing date means no WHERE clause is added, so every contract type is returned.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of ContractTypeLookupInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of ContractTypeLookupInfoList, Nullable(Of DateTime)))
            ' Rows can be added only while IsReadOnly is False. Switching off list-changed events
            ' avoids one notification for each added row.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' SELECT * ties the loaded values to the column names that Child_Fetch reads,
                    ' not to the order of the columns.
                    cmd.CommandText = String.Format("SELECT * 
                              FROM {0}",
                                  "[cm].[ContractType]")

                    ' With a date set, only rows whose LastModifiedOn is on or after it come back,
                    ' and the value is sent as a parameter.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate",
                                                                                         "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While dr.Read()
                            Add(ContractTypeLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Locks the list and turns notifications back on after the connection has been
            ' released.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
