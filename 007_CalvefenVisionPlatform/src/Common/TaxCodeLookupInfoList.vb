' Provides a read-only list of TaxCodeLookupInfo items (id, code, description and active flag)
' from [cm].[TaxCode]. GetBaseTaxList sends the private Criteria through the data portal to a
' fetch that leaves out every id returned by [cm].[InvalidTaxCodeHierarchy] for a given tax code
' and base. TaxCode.ValidBaseTaxCode checks the same function, so for the same pair of ids the
' list offers exactly the bases that rule accepts. A fetch without criteria goes to the
' date-criteria overload, which loads all rows or only those modified since a date.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache

Namespace Common

    <Serializable()> _
    Public NotInheritable Class TaxCodeLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of TaxCodeLookupInfoList, TaxCodeLookupInfo)

#Region " Properties "

        ''' <summary>
        ''' Shares the "TaxCode" cache name with TaxCodeInfoList.
        ''' </summary>
        Private _CacheProperties As New CacheRepository("TaxCode", Nothing)
        Friend Overrides ReadOnly Property CacheProperities() As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Serializable so its two ids can travel through the data portal to the DataPortal_Fetch
        ''' overload that takes a Criteria.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Inherits CriteriaBase

            Private _TaxCodeId As Integer
            Public ReadOnly Property TaxCodeId() As Integer
                Get
                    Return _TaxCodeId
                End Get
            End Property

            Private _BaseTaxCodeId As Integer
            Public ReadOnly Property BaseTaxCodeId() As Integer
                Get
                    Return _BaseTaxCodeId
                End Get
            End Property

            Public Sub New(TaxCodeId As Integer, BaseTaxCodeId As Integer)
                _TaxCodeId = TaxCodeId
                _BaseTaxCodeId = BaseTaxCodeId
            End Sub

        End Class

#Region " Factory Methods "

        Public Shared Function GetBaseTaxList(ByVal TaxCodeId As Integer, BaseTaxCodeId As Integer) As TaxCodeLookupInfoList
            Return DataPortal.Fetch(Of TaxCodeLookupInfoList)(New Criteria(TaxCodeId, BaseTaxCodeId))
        End Function


#End Region

#Region " Data Access "

        ''' <summary>
        ''' CSLA picks the fetch overload by the type of the criteria. This one is reached with no
        ''' criteria and forwards a null date, so the whole table is loaded.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of TaxCodeLookupInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(criteria As Criteria)

            ' The list is unlocked and change events are muted only while rows are being added.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = manager.Connection.CreateCommand

                    command.CommandType = CommandType.Text

                    ' Expands to SELECT TaxCodeId, Code, Description, IsActive FROM [cm].[TaxCode]
                    ' WHERE TaxCodeId NOT IN (SELECT TaxCodeId FROM
                    ' [cm].[InvalidTaxCodeHierarchy](@TaxCodeId,@BaseTaxCodeId)). Inactive codes
                    ' are not filtered out.
                    command.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} " _
                                                        & "WHERE {0} NOT IN (SELECT {0} FROM {5}({6},{7}))", _
                                                        "TaxCodeId", _
                                                        "Code", _
                                                        "Description", _
                                                        "IsActive", _
                                                        "[cm].[TaxCode]", _
                                                        "[cm].[InvalidTaxCodeHierarchy]", _
                                                        "@TaxCodeId", "@BaseTaxCodeId")

                    command.Parameters.AddWithValue("@TaxCodeId", criteria.TaxCodeId)
                    command.Parameters.AddWithValue("@BaseTaxCodeId", criteria.BaseTaxCodeId)

                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Me.Add(TaxCodeLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Reads the same four columns without the hierarchy exclusion. A date, when given, limits
        ''' the load to rows whose LastModifiedOn is on or after it.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of TaxCodeLookupInfoList, Date?))

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = manager.Connection.CreateCommand

                    Dim sql As String

                    command.CommandType = CommandType.Text

                    sql = "SELECT {0},{1},{2},{3} FROM {4} "

                    command.CommandText = String.Format(sql, "TaxCodeId", "Code", "Description", "IsActive", _
                                                        "[cm].[TaxCode]")

                    If criteria.Value.HasValue Then
                        command.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Me.Add(TaxCodeLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub


#End Region

    End Class

End Namespace
