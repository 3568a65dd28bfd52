' Loads customer groups from [dr].[CustomerGroup] into a read-only list of read-only items. The
' list's DataPortal_Fetch opens a Platform connection and builds a four-column SELECT, filtered by
' LastModifiedOn only when a date is given. It passes the reader for each row read to
' CustomerGroupLookupInfo.GetObject, which goes through the CSLA child data portal to Child_Fetch
' to copy the columns into fields. The list is unlocked for the adds and locked again afterwards.
' Items are only built from data rows, so this list has no placeholder entry.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Namespace Reporting.Debtors

    <Serializable()> _
    Public NotInheritable Class CustomerGroupLookupInfo
        Inherits CalvefenReadOnlyBase(Of CustomerGroupLookupInfo)
        Implements IComboCheckedList


#Region " Business Properties "
        ''' <summary>
        ''' Filled only by Child_Fetch from the CustomerGroupId column. No property has a setter, so
        ''' values do not change after load.
        ''' </summary>
        Private _Id As Integer
        Private _description As String
        Private _code As String
        Private _active As Boolean

        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property
        Public ReadOnly Property Description As String Implements IComboCheckedList.Description
            Get
                Return _description
            End Get
        End Property
        Public ReadOnly Property Code As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property
        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return _active
            End Get
        End Property

#End Region


#Region " Factory Methods "

        Private Sub New()
            ' forces use of factory methods.
        End Sub

        ''' <summary>
        ''' Used by the CustomerGroupLookupInfoList fetch, this method retrieves this
        ''' child object from the current data row.
        ''' </summary>
        ''' <param name="dr">The current data row from the list fetch</param>
        ''' <returns>A populated child object</returns>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CustomerGroupLookupInfo

            ' FetchChild creates the instance through the private constructor and invokes
            ' Child_Fetch with this reader, so the reader must already sit on a row from a
            ' successful Read.
            Return DataPortal.FetchChild(Of CustomerGroupLookupInfo)(dr)

        End Function

#End Region

#Region " Data Access "


        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                ' These column names must match those in the list's SELECT text, because each
                ' getter reads its column by name.
                _Id = .GetInteger("CustomerGroupId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _active = .GetBoolean("IsActive")


            End With

        End Sub

#End Region

    End Class

    <Serializable()> _
    Public NotInheritable Class CustomerGroupLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of CustomerGroupLookupInfoList, CustomerGroupLookupInfo)



#Region " Factory Methods "

        Private Sub New()
            'forces use of factory methods
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' The parameterless fetch passes a criteria holding Nothing, so HasValue is False below
        ''' and the whole table is returned.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()

            DataPortal_Fetch(New SingleCriteria(Of CustomerGroupLookupInfoList, Date?)(Nothing))

        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomerGroupLookupInfoList, Date?))

            ' A read-only CSLA list refuses Add, so it is unlocked for loading and locked again at
            ' the end.
            Me.IsReadOnly = False
            Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text

                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4}", _
                                    "CustomerGroupId", _
                                    "Code", _
                                    "Description", _
                                    "IsActive", _
                                    "[dr].[CustomerGroup]")

                    ' Example: with a date, the text ends ' WHERE LastModifiedOn >=
                    ' @LastRetrievalDate', so rows changed on or after that moment are returned,
                    ' the boundary included.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(CustomerGroupLookupInfo.GetObject(dr))
                        End While

                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
        End Sub

#End Region

    End Class

End Namespace
