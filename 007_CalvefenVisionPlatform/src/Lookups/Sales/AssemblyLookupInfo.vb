' Supplies a read-only, cacheable lookup of products that have a current assembly version, for
' combo and checked-list controls. AssemblyLookupInfoList.DataPortal_Fetch builds and runs a text
' query that joins the product table to the assembly table. It then passes the shared reader to
' AssemblyLookupInfo.GetObject once per row, so each row becomes one child item. The list is made
' writable and its change events are muted only while it fills, and both are restored afterwards.
' An optional date criterion narrows the result to assemblies modified on or after that date.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Core.Cache
Imports Csla

Namespace Lookups.Sales

    ''' <summary>
    ''' One lookup row whose four values are set once in Child_Fetch and are only exposed through
    ''' read-only properties.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class AssemblyLookupInfo
        Inherits CalvefenReadOnlyBase(Of AssemblyLookupInfo)
        Implements IComboCheckedList

#Region " Properties "

        Private _Id As Integer
        ''' <summary>
        ''' Marks Id as the key field for data binding. The value comes from the ProductId column,
        ''' so the key is the product's id.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True)> _
        Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
            Get
                Return Me._Id
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
            Get
                Return Me._code
            End Get
        End Property

        Private _description As String
        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
            Get
                Return Me._description
            End Get
        End Property

        Private _active As Boolean
        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return Me._active
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Require use of factory method.
        End Sub

        ''' <summary>
        ''' Called by the list fetch for each row it reads. The reader must already be positioned on
        ''' the row, because Child_Fetch reads the current row without advancing.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As AssemblyLookupInfo
            Return DataPortal.FetchChild(Of AssemblyLookupInfo)(edr)
        End Function

#End Region

#Region " Data Access - Fetch "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Value properties
            With edr
                Me._Id = .GetInteger("ProductId")
                Me._code = .GetString("Code")
                Me._description = .GetString("Description")
                Me._active = .GetBoolean("IsActive")
            End With

        End Sub

#End Region

    End Class

    <Serializable()> _
    Public NotInheritable Class AssemblyLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of AssemblyLookupInfoList, AssemblyLookupInfo)

#Region " Properties "

        Private _cacheProperties As CacheRepository
        ''' <summary>
        ''' Gives the caching layer this list's cache settings, which are created in the
        ''' constructor.
        ''' </summary>
        Friend Overrides ReadOnly Property CacheProperities() As CacheRepository
            Get
                Return Me._cacheProperties
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' The cache settings are keyed by the name "Assembly", and the second argument is left
            ' as Nothing.
            Me._cacheProperties = New CacheRepository("Assembly", Nothing)
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The parameterless fetch delegates with a null date, so no WHERE clause is added and
        ''' every product with a current assembly is returned.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of AssemblyLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AssemblyLookupInfoList, Date?))

            ' The list must be writable for Add to succeed. Muting events avoids raising one
            ' ListChanged notification for each added row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' The join keeps only assembly rows flagged CurrentVersion = 1, and only the
                    ' product's columns are selected.
                    cmd.CommandText = _
                        String.Format("SELECT P.{0}, P.{1}, P.{2}, P.{3} " & _
                                      "FROM {4} AS P " & _
                                      "INNER JOIN {5} AS B " & _
                                      "ON B.{6} = P.{0} AND B.{7} = 1", _
                                      "ProductId", _
                                      "Code", _
                                      "Description", _
                                      "IsActive", _
                                      "[ic].[Product]", _
                                      "[ic].[Assembly]", _
                                      "ProductId", _
                                      "CurrentVersion" _
                            )


                    ' When a date is given, only assemblies whose LastModifiedOn is on or after it
                    ' are returned. The date is sent as a SQL parameter rather than written into
                    ' the text.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE B.{0} >= @LastRetrievalDate", _
                                                         "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(AssemblyLookupInfo.GetObject(edr))
                        End While

                    End Using
                End Using
            End Using

            ' Restores the read-only state and change notifications once every row has been added.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
