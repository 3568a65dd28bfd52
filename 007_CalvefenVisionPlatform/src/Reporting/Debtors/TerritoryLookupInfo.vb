' Loads territories from [dr].[Territory] into a read-only lookup list that starts with a '(None)'
' entry. The list fetch adds that entry via NewObject, which goes through CreateChild to
' Child_Create. It then walks the reader and builds one item per row via GetObject, which goes
' through FetchChild to Child_Fetch. A nullable date criteria appends a LastModifiedOn filter when
' it holds a value. IsReadOnly is lowered for the duration of the adds and raised again after the
' reader and connection are disposed.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Namespace Reporting.Debtors

    <Serializable()> _
    Public NotInheritable Class TerritoryLookupInfo
        Inherits CalvefenReadOnlyBase(Of TerritoryLookupInfo)
        Implements IComboCheckedList

#Region " Business Properties "

        ''' <summary>
        ''' Set to -1 for the placeholder made by Child_Create; otherwise taken from the TerritoryId
        ''' column.
        ''' </summary>
        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _Active As Boolean

        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String Implements IComboCheckedList.Code
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IComboCheckedList.Description
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return _Active
            End Get
        End Property


#End Region

#Region " Factory Methods "

        Private Sub New()
            ' forces use of factory methods.
        End Sub

        Friend Shared Function NewObject() As TerritoryLookupInfo

            ' CreateChild builds the item through the private constructor and runs Child_Create.
            Return DataPortal.CreateChild(Of TerritoryLookupInfo)()

        End Function

        ''' <summary>
        ''' Used by the TerritoryLookupInfoList fetch, this method retrieves this
        ''' child object from the current data row.
        ''' </summary>
        ''' <param name="edr">The current data row from the list fetch</param>
        ''' <returns>A populated child object</returns>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As TerritoryLookupInfo

            ' FetchChild builds the item and passes this reader to Child_Fetch, which reads the
            ' row the reader is currently on.
            Return DataPortal.FetchChild(Of TerritoryLookupInfo)(edr)

        End Function

#End Region

#Region " Data Access "


        ''' <summary>
        ''' Placeholder values are Id -1, Code and Description '(None)', and Active True.
        ''' </summary>
        Private Sub Child_Create()

            _Id = -1
            _Code = "(None)"
            _Description = "(None)"
            Me._Active = True

        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' These column names must match the SELECT built in the list fetch.
            _Id = edr.GetInteger("TerritoryId")
            _Code = edr.GetString("Code")
            _Description = edr.GetString("Description")
            _Active = edr.GetBoolean("IsActive")

        End Sub

#End Region


    End Class

    <Serializable()> _
    Public NotInheritable Class TerritoryLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of TerritoryLookupInfoList, TerritoryLookupInfo)

#Region " Factory Methods "

        Private Sub New()
            'forces use of factory method
        End Sub

#End Region

#Region "Data Access"

        Private Overloads Sub DataPortal_Fetch()

            ' Forwards an empty criteria, so no LastModifiedOn filter is applied and the whole
            ' table is read.
            DataPortal_Fetch(New SingleCriteria(Of TerritoryLookupInfoList, Date?)(Nothing))

        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TerritoryLookupInfoList, Date?))

            Me.IsReadOnly = False
            ' The placeholder goes in first and is kept even for date-filtered fetches, so a fetch
            ' with no changed rows still returns one item.
            Me.Add(TerritoryLookupInfo.NewObject)
            Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text

                    ' Line breaks and indentation in the multi-line literal become whitespace in
                    ' the SQL and do not change the query.
                    cmd.CommandText = String.Format("SELECT {0},
                                     {1},
                                     {2},
                                     {3}
                                FROM {4}", "TerritoryId",
                                           "Code",
                                           "Description",
                                           "IsActive",
                                           "[dr].[Territory]")

                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(TerritoryLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Locked only after every row is added, because the adds above would be refused while
            ' IsReadOnly is True.
            Me.IsReadOnly = True
        End Sub

#End Region

    End Class

End Namespace
