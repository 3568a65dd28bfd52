' Builds two read-only lists from the [cm].[SortCode] table: SortCodeInfoList of SortCodeInfo
' items and SortCodeLookupInfoList of SortCodeLookupInfo items, the latter implementing
' ILookupInfo. Each list's fetch runs one SELECT, optionally limited to rows modified on or after
' a given date. It then loops over the reader, handing each positioned row to the item's
' GetObject, which copies the columns through Child_Fetch. During the load the list is unlocked
' for adds and its events are silenced, and both are restored at the end. SortCodeLookupInfo also
' offers GetAllObject, a built item that stands for every sort code.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Security.Permissions
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core.Attributes

Namespace Common

    <Serializable()> _
    Public NotInheritable Class SortCodeInfoList
        Inherits CalvefenReadOnlyListBase(Of SortCodeInfoList, SortCodeInfo)

        Private Sub New()
        End Sub

        Private Overloads Sub DataPortal_Fetch()

            ' Nothing as the date means no WHERE clause is added, so the parameterless fetch
            ' returns every row.
            DataPortal_Fetch(New SingleCriteria(Of SortCodeInfoList, DateTime?)(Nothing))

        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SortCodeInfoList, Nullable(Of DateTime)))

            ' The list is read-only to callers, so it must be opened here or the Add calls below
            ' would be refused. List-changed events are turned off so bound consumers are not
            ' notified once per row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cnMgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = cnMgr.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    cm.CommandText = String.Format("SELECT * FROM {0} ", "[cm].[SortCode]")
                    If criteria.Value.HasValue Then
                        ' With a date, only rows whose LastModifiedOn is at or after it are read,
                        ' and the date goes in as a parameter. For example, passing the time of
                        ' the last load returns just the rows changed since then.
                        cm.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If
                    Using edr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        With edr
                            ' Each pass hands the reader, already on the new row, to the child
                            ' factory; only Read advances it.
                            While .Read
                                Me.Add(SortCodeInfo.GetObject(edr))
                            End While
                        End With
                    End Using
                End Using
            End Using

            ' Locks the list again and turns events back on once loading ends.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

    End Class

    <Serializable()> _
    Public NotInheritable Class SortCodeLookupInfo

        Inherits CalvefenReadOnlyBase(Of SortCodeLookupInfo)
        Implements ILookupInfo

        ''' <summary>
        ''' Satisfies ILookupInfo.Id as well as the base Id, so lookup consumers see the SortCodeId.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String Implements ILookupInfo.Code
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Description As String Implements ILookupInfo.Description
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property CustomerActive As Boolean
            Get
                Return _customerActive
            End Get
        End Property

        Public ReadOnly Property SupplierActive As Boolean
            Get
                Return _supplierActive
            End Get
        End Property

        Public ReadOnly Property ProductActive As Boolean
            Get
                Return _productActive
            End Get
        End Property

        Public ReadOnly Property JobActive As Boolean
            Get
                Return _jobActive
            End Get
        End Property

        ''' <summary>
        ''' Returns _generalLedgerActive, which Child_Fetch fills from the AccountActive column.
        ''' </summary>
        Public ReadOnly Property AccountActive As Boolean
            Get
                Return _generalLedgerActive
            End Get
        End Property

        Public ReadOnly Property FixedAssetActive As Boolean
            Get
                Return _fixedAssetActive
            End Get
        End Property

        Public ReadOnly Property ServiceActive As Boolean
            Get
                Return _serviceActive
            End Get
        End Property

        Private Sub New()
        End Sub

#Region "Factory Methods"
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SortCodeLookupInfo
            Return DataPortal.FetchChild(Of SortCodeLookupInfo)(dr)
        End Function

        ''' <summary>
        ''' Builds an item that is not read from the table: id -1, code "0" and description "All
        ''' Sort Codes". Its five True arguments fill the customer, supplier, product, job and
        ''' general ledger flags. serviceActive takes its default False, and fixed asset has no
        ''' parameter, so both read False.
        ''' </summary>
        Public Shared Function GetAllObject() As SortCodeLookupInfo
            Return New SortCodeLookupInfo(-1, "0", "All Sort Codes", True, True, True, True, True)
        End Function

        ''' <summary>
        ''' Used only by GetAllObject. The optional flags default to False, and _fixedAssetActive is
        ''' not among the parameters, so it keeps its field default.
        ''' </summary>
        Private Sub New(id As Integer, code As String, description As String,
                        Optional customerActive As Boolean = False,
                        Optional supplierActive As Boolean = False,
                        Optional productActive As Boolean = False,
                        Optional jobActive As Boolean = False,
                        Optional generalLedgerActive As Boolean = False,
                        Optional serviceActive As Boolean = False)
            Me._Id = id
            Me._code = code
            Me._description = description
            Me._customerActive = customerActive
            Me._supplierActive = supplierActive
            Me._productActive = productActive
            Me._jobActive = jobActive
            Me._generalLedgerActive = generalLedgerActive
            Me._serviceActive = serviceActive
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The same column-to-field copy as SortCodeInfo.Child_Fetch, with AccountActive going into
        ''' _generalLedgerActive.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("SortCodeId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _customerActive = .GetBoolean("CustomerActive")
                _supplierActive = .GetBoolean("SupplierActive")
                _jobActive = .GetBoolean("JobActive")
                _productActive = .GetBoolean("ProductActive")
                _generalLedgerActive = .GetBoolean("AccountActive")
                _fixedAssetActive = .GetBoolean("FixedAssetActive")
                _serviceActive = .GetBoolean("ServiceActive")
            End With
        End Sub

#End Region

#Region "Definitions"

#Region "Declarations"

        Private _Id As Integer
        Private _code As String
        Private _description As String
        Private _customerActive As Boolean
        Private _supplierActive As Boolean
        Private _productActive As Boolean
        Private _jobActive As Boolean
        Private _generalLedgerActive As Boolean
        Private _fixedAssetActive As Boolean
        Private _serviceActive As Boolean
#End Region

#End Region

    End Class

    <Serializable()> _
    Public NotInheritable Class SortCodeLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of SortCodeLookupInfoList, SortCodeLookupInfo)

        Private Sub New()
        End Sub

        Private Overloads Sub DataPortal_Fetch()
            ' Passes Nothing as the date, so the fetch below adds no WHERE clause and reads every
            ' row.
            DataPortal_Fetch(New SingleCriteria(Of PriorityLookupInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PriorityLookupInfoList, Nullable(Of DateTime)))
            ' Follows the same load pattern as SortCodeInfoList: unlock for the adds, silence
            ' events, then restore both at the end.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cnMgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = cnMgr.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    cm.CommandText = String.Format("SELECT * FROM {0} ", "[cm].[SortCode]")
                    ' A date limits the result to rows whose LastModifiedOn is at or after it.
                    If criteria.Value.HasValue Then
                        cm.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If
                    Using edr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        With edr
                            While .Read
                                ' Each row becomes one SortCodeLookupInfo. The list holds table
                                ' rows only, so GetAllObject's item is not part of it.
                                Me.Add(SortCodeLookupInfo.GetObject(edr))
                            End While
                        End With
                    End Using
                End Using
            End Using

            ' Restores the read-only state and list-changed events after the last row.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub
    End Class

End Namespace
