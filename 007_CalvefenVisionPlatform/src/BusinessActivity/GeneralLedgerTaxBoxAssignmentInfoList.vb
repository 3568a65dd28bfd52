' Loads, as a read-only list, every tax box assignment that is tied to a general ledger account,
' with the account and the tax box each turned into display text. The list's DataPortal_Fetch runs
' one joined query. For each result row it asks the item's GetObject to build a child through the
' data portal, and the child fills itself in Child_Fetch from the same open reader. The list is
' unlocked, with its change events muted, only while the rows are added.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace BusinessActivity

    <Serializable()>
    Public Class GeneralLedgerTaxBoxAssignmentInfo
        Inherits CalvefenReadOnlyBase(Of GeneralLedgerTaxBoxAssignmentInfo)

#Region " Properties "

        ''' <summary>
        ''' Key of the assignment row itself, read from TaxBoxAssignmentId, not the key of the
        ''' account or the tax box.
        ''' </summary>
        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _AccountId As Integer
        Public ReadOnly Property AccountId() As Integer
            Get
                Return _AccountId
            End Get
        End Property

        ''' <summary>
        ''' Display text built in Child_Fetch as the code followed by the description in brackets,
        ''' so code 4000 with description Sales gives "4000 (Sales)".
        ''' </summary>
        Private _Account As String
        Public ReadOnly Property Account() As String
            Get
                Return _Account
            End Get
        End Property

        Private _TaxBoxId As Integer
        Public ReadOnly Property TaxBoxId() As Integer
            Get
                Return _TaxBoxId
            End Get
        End Property

        Private _TaxBox As String
        Public ReadOnly Property TaxBox() As String
            Get
                Return _TaxBox
            End Get
        End Property

#End Region

#Region " Factory "

        ''' <summary>
        ''' Private so that items are built only through GetObject and the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Reads only the reader's current row; the caller owns the reader and moves it forward.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As GeneralLedgerTaxBoxAssignmentInfo
            Return DataPortal.FetchChild(Of GeneralLedgerTaxBoxAssignmentInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("TaxBoxAssignmentId")
                _AccountId = .GetInteger("AccountId")
                ' These column names are the aliases set in the list's query, so renaming an alias
                ' there breaks these reads.
                _Account = String.Format("{0} ({1})", .GetString("AccountCode"), .GetString("AccountDescription"))
                _TaxBoxId = .GetInteger("TaxBoxId")
                _TaxBox = String.Format("{0} ({1})", .GetString("TaxBoxCode"), .GetString("TaxBoxDescription"))
            End With
        End Sub

#End Region

    End Class

    <Serializable()>
    Public Class GeneralLedgerTaxBoxAssignmentInfoList
        Inherits CalvefenReadOnlyListBase(Of GeneralLedgerTaxBoxAssignmentInfoList, GeneralLedgerTaxBoxAssignmentInfo)

#Region " Factory "

        Public Sub New()

        End Sub

#End Region

#Region " Data Access	 "

        ''' <summary>
        ''' The read-only flag is lifted first because Add is refused on a locked list, and change
        ''' events stay off so bound controls get no notice for each added row.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text

                    ' Both Description columns are aliased (AccountDescription and
                    ' TaxBoxDescription), and TB.Code becomes TaxBoxCode, so Child_Fetch can tell
                    ' them apart. Placeholder {1} appears three times, so T.AccountId is selected,
                    ' joined on and filtered on. The left joins keep an assignment even when its
                    ' account or tax box has no matching row; those columns then come back null.
                    cmd.CommandText = _
                        String.Format("SELECT T.{0}, T.{1}, A.{2}, A.{3} AS AccountDescription, T.{4}, TB.{5} AS TaxBoxCode, TB.{6} AS TaxBoxDescription FROM {7} T LEFT OUTER JOIN {8} A ON A.{9} = T.{1} LEFT OUTER JOIN {10} TB ON TB.{11} = T.{4} WHERE T.{1} IS NOT NULL", _
                                      "TaxBoxAssignmentId", _
                                      "AccountId", _
                                      "AccountCode", _
                                      "Description", _
                                      "TaxBoxId", _
                                      "Code", _
                                      "Description", _
                                      "[ba].[TaxBoxAssignment]", _
                                      "[gl].[AccountExpanded]", _
                                      "AccountId", _
                                      "[ba].[TaxBox]", _
                                      "TaxBoxId")

                    Using sdr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While sdr.Read()
                            Me.Add(GeneralLedgerTaxBoxAssignmentInfo.GetObject(sdr))
                        End While
                    End Using
                End Using

            End Using

            ' Set back only after the reader and connection are disposed, so callers get a locked
            ' list.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
