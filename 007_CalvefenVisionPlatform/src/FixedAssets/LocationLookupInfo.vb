' Provides a lightweight lookup view of locations: LocationLookupInfo holds just the identifier,
' code, description and active flag of one [fa].[Location] row, and LocationLookupInfoList fills
' itself with one such item per row returned. Control flows from the list's fetch, which runs the
' query and walks the reader, to LocationLookupInfo.GetObject, which hands the same reader to the
' CSLA child data portal so that Child_Fetch copies the current row's columns. Both classes have
' private constructors, so instances come only through the data portal.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets

#Region " LocationLookupInfo "

    ''' <summary>
    ''' Self deserializing (ReadOnly) class to show how 
    ''' to retrieve a read only list with a few properties without
    ''' retrieving the whole object.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class LocationLookupInfo
        Inherits CalvefenReadOnlyBase(Of LocationLookupInfo)
        Implements ILookupInfo, IWebLookupInfo

#Region " Business Methods "

        ''' <summary>
        ''' Child_Fetch is the only code that writes these fields; the public properties expose them
        ''' read-only and satisfy both lookup interfaces.
        ''' </summary>
        Private _Id As Integer
        Private _code As String
        Private _description As String
        Private _active As Boolean

        Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String Implements ILookupInfo.Code, IWebLookupInfo.Code
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Description As String Implements ILookupInfo.Description, IWebLookupInfo.Description
            Get
                Return _description
            End Get
        End Property

        ''' <summary>
        ''' Active is exposed only through IWebLookupInfo; ILookupInfo consumers see just Id, Code
        ''' and Description.
        ''' </summary>
        Public ReadOnly Property Active As Boolean Implements IWebLookupInfo.Active
            Get
                Return _active
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Prevent direct creation of objects
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a LocationLookupInfo object from the database.
        ''' </summary>
        ''' <param name="dr">The data reader.</param>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As LocationLookupInfo
            ' FetchChild creates the instance through the private constructor and calls
            ' Child_Fetch with this reader, so the reader must already be positioned on a row.
            Return DataPortal.FetchChild(Of LocationLookupInfo)(dr)
        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' Only these four columns are read, even though the list's query selects every
                ' column; the key column is LocationId.
                _Id = .GetInteger("LocationId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

#End Region

#Region " LocationLookupInfoList "

    <Serializable()> _
    Public NotInheritable Class LocationLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of LocationLookupInfoList, LocationLookupInfo)

#Region " Factory Methods "

        Private Sub New()
            ' Prevent direct creation of objects
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a LocationLookupInfoList collection.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            ' Passing Nothing leaves criteria.Value without a value, so the full table is loaded.
            Me.DataPortal_Fetch(New SingleCriteria(Of LocationLookupInfoList, Nullable(Of Date))(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of LocationLookupInfoList, Nullable(Of Date)))
            ' Read-only is lifted and list-change events are suppressed so rows can be added
            ' without one notification per row; both are restored at the end.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text

                    cmd.CommandText = String.Format("SELECT *
                              FROM {0}", "[fa].[Location]")


                    ' When a date is given, only rows whose LastModifiedOn is at or after it are
                    ' returned, which lets a caller refresh incrementally.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While sdr.Read()
                            Me.Add(LocationLookupInfo.GetObject(sdr))
                        End While
                    End Using

                End Using

            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region

End Namespace
