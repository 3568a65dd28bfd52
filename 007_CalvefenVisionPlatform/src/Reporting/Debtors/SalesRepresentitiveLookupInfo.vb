' Loads sales representatives from [dr].[SalesRepresentative] into a read-only lookup list, with a
' '(None)' placeholder placed first. The list fetch unlocks itself and adds the placeholder from
' NewObject, which reaches Child_Create through the CSLA child data portal. It then adds one item
' per row by passing the reader to GetObject, which reaches Child_Fetch. A nullable date criteria
' can limit the rows to those modified on or after that date, and the list is locked again at the
' end.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Namespace Reporting.Debtors

    <Serializable()> _
    Public NotInheritable Class SalesRepresentativeLookupInfo
        Inherits CalvefenReadOnlyBase(Of SalesRepresentativeLookupInfo)
        Implements IComboCheckedList


#Region " Business Properties and Methods "

        Private _Id As Integer
        Private _code As String
        ''' <summary>
        ''' Holds the representative's Name column, which the interface exposes as Description.
        ''' </summary>
        Private _description As String
        Private _active As Boolean

        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IComboCheckedList.Description
            Get
                Return _description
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

        Friend Shared Function NewObject() As SalesRepresentativeLookupInfo

            ' CreateChild builds the item through the private constructor and invokes
            ' Child_Create, which fills in the placeholder values.
            Return DataPortal.CreateChild(Of SalesRepresentativeLookupInfo)()

        End Function

        ''' <summary>
        ''' Used by the SalesRepresentativeLookupInfoList fetch, this method retrieves this
        ''' child object from the current data row.
        ''' </summary>
        ''' <param name="dr">The current data row from the list fetch</param>
        ''' <returns>A populated child object</returns>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SalesRepresentativeLookupInfo

            ' FetchChild invokes Child_Fetch with this reader, which must already sit on a row
            ' returned by Read.
            Return DataPortal.FetchChild(Of SalesRepresentativeLookupInfo)(dr)

        End Function

#End Region

#Region " Data Access "


        Private Sub Child_Create()

            ' Placeholder values are Id -1, '(None)' for code and description, and Active True.
            _Id = -1
            _code = "(None)"
            _description = "(None)"
            Me._active = True

        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                _Id = .GetInteger("SalesRepresentativeId")
                _code = .GetString("Code")
                ' The Name column is mapped to Description, so renaming that column in the list's
                ' SELECT would break this read.
                _description = .GetString("Name")
                _active = .GetBoolean("IsActive")


            End With

        End Sub

#End Region


    End Class

    <Serializable()> _
    Public NotInheritable Class SalesRepresentativeLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of SalesRepresentativeLookupInfoList, SalesRepresentativeLookupInfo)


#Region " Factory Methods "

        Private Sub New()
            'forces use of factory methods
        End Sub

#End Region

#Region "Data Access"

        Private Overloads Sub DataPortal_Fetch()

            ' A criteria holding Nothing skips the date filter, so every row is read.
            DataPortal_Fetch(New SingleCriteria(Of SalesRepresentativeLookupInfoList, Date?)(Nothing))

        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesRepresentativeLookupInfoList, Date?))

            Me.IsReadOnly = False

            ' Added before any rows and whatever the criteria, so it sits at index 0; with two
            ' matching rows the list holds three items.
            Me.Add(SalesRepresentativeLookupInfo.NewObject)


            Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text

                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}  FROM {4}", _
                                    "SalesRepresentativeId", _
                                    "Code", _
                                    "Name", _
                                    "IsActive", _
                                    "[dr].[SalesRepresentative]")

                    ' Example: a date criteria turns the text into '... FROM
                    ' [dr].[SalesRepresentative] WHERE LastModifiedOn >= @LastRetrievalDate'. The
                    ' date is bound through a parameter rather than spliced into the text.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Me.Add(SalesRepresentativeLookupInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
        End Sub


#End Region

    End Class


End Namespace
