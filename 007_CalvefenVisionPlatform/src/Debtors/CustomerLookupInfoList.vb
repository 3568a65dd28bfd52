' Loads CustomerLookupInfo items with a text query against [dr].[Customer], ordered by Code. With
' no criteria date the whole table is read. With a date, only rows whose LastModifiedOn is on or
' after it are returned, and the date is passed as a parameter. Each row becomes an item through
' CustomerLookupInfo.GetObject while the list is temporarily writable and its change events are
' off.
Option Strict On
Option Explicit On
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache

Namespace Debtors

    <Serializable()> _
    Public NotInheritable Class CustomerLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of CustomerLookupInfoList, CustomerLookupInfo)

        ''' <summary>
        ''' Customer cache with no list of related names, unlike CustomerInfoList.
        ''' </summary>
        Private _CacheProperties As New CacheRepository("Customer", Nothing)
        Friend Overrides ReadOnly Property CacheProperities As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

        ''' <summary>
        ''' Overridden to True for this list; CustomerInfoList does not override it.
        ''' </summary>
        Protected Overrides ReadOnly Property UseCachedDictionary As Boolean
            Get
                Return True
            End Get
        End Property

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Delegates with a Nothing date, which reads every customer row.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of CustomerLookupInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of CustomerLookupInfoList, Nullable(Of DateTime)))
            ' Makes the list writable and turns off change notifications so each Add does not
            ' raise an event; both are restored once the reader and connection close.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' With the placeholders filled in, the text reads SELECT CustomerId, Code,
                    ' Name, IsActive, IsProspective, C.HeadOfficeId FROM [dr].[Customer] C, with
                    ' line breaks and padding between the columns.
                    cmd.CommandText = String.Format("SELECT {0}, " & vbCrLf & _
                                                    "                                     {1}, " & vbCrLf & _
                                                    "                                     {2}, " & vbCrLf & _
                                                    "                                     {3}, " & vbCrLf & _
                                                    "                                     {4}," & vbCrLf & _
                                                    "                                    C.{5}" & vbCrLf & _
                                                    "                            FROM {6} C", _
                                                        "CustomerId", _
                                                        "Code", _
                                                        "Name", _
                                                        "IsActive", _
                                                        "IsProspective", _
                                                        "HeadOfficeId", _
                                                        "[dr].[Customer]")

                    If criteria.Value.HasValue Then
                        ' Appended before ORDER BY, so these two steps must stay in this order;
                        ' with a date the query ends WHERE LastModifiedOn >= @LastRetrievalDate
                        ' ORDER BY Code ASC.
                        cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        ' The date goes in as a parameter value rather than being formatted into
                        ' the SQL text.
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value.Value)
                    End If
                    cmd.CommandText += String.Format(" ORDER BY {0} ASC", "Code")

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Each row is added in Code order, as returned by the query.
                        While dr.Read
                            Me.Add(CustomerLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

    End Class
End Namespace
