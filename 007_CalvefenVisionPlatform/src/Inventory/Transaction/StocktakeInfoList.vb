' Loads the stocktakes that are not yet posted from the platform database as a read-only list,
' each with a location label and counts of counted and total lines.
' StocktakeInfoList.DataPortal_Fetch runs one text query that joins each stocktake to its location
' and counts its lines in correlated subqueries. It passes every reader row to
' StocktakeInfo.GetObject, which goes through the data portal to StocktakeInfo.Child_Fetch to copy
' the columns into private fields. The list is unlocked and its change events are muted while it
' fills, then it is locked again. Progress figures are computed from the two counts each time they
' are read.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Transaction
    ''' <summary>
    ''' Immutable summary of one stocktake row; every field is set only in Child_Fetch and exposed
    ''' through getters without setters.
    ''' </summary>
    <Serializable()>
    Public Class StocktakeInfo
        Inherits CalvefenReadOnlyBase(Of StocktakeInfo)

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Overrides the base identity with the value of the StocktakeId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _id
            End Get
        End Property
        Private _id As Integer

        Public ReadOnly Property StocktakeNumber As String
            Get
                Return _stocktakeNumber
            End Get
        End Property
        Private _stocktakeNumber As String

        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property
        Private _Description As String

        Public ReadOnly Property UserId As Integer
            Get
                Return _userId
            End Get
        End Property
        Private _userId As Integer

        Public ReadOnly Property IsPosted As Boolean
            Get
                Return _IsPosted
            End Get
        End Property
        Private _IsPosted As Boolean

        Public ReadOnly Property TransactionDate As Date
            Get
                Return _TransactionDate
            End Get
        End Property
        Private _TransactionDate As Date

        Public ReadOnly Property CountedOn As Date
            Get
                Return _CountedOn
            End Get
        End Property
        Private _CountedOn As Date

        Public ReadOnly Property StartBatchNo As Integer
            Get
                Return _StartBatchNo
            End Get
        End Property
        Private _StartBatchNo As Integer

        Public ReadOnly Property LocationId As Integer
            Get
                Return _LocationId
            End Get
        End Property
        Private _LocationId As Integer

        ''' <summary>
        ''' Display label built as "Code (Description)" from the joined location columns; LocationId
        ''' holds the key itself.
        ''' </summary>
        Public ReadOnly Property Location As String
            Get
                Return _Location
            End Get
        End Property
        Private _Location As String

        Public ReadOnly Property IncludeInActive As Boolean
            Get
                Return _IncludeInActive
            End Get
        End Property
        Private _IncludeInActive As Boolean

        Public ReadOnly Property IncludeLot As Boolean
            Get
                Return _IncludeLot
            End Get
        End Property
        Private _IncludeLot As Boolean

        Public ReadOnly Property IncludeSerial As Boolean
            Get
                Return _IncludeSerial
            End Get
        End Property
        Private _IncludeSerial As Boolean

        Public ReadOnly Property CreatedBy As String
            Get
                Return _createdBy
            End Get
        End Property
        Private _createdBy As String

        Public ReadOnly Property CreatedOn As Date
            Get
                Return _createdOn
            End Get
        End Property
        Private _createdOn As Date

        Public ReadOnly Property LastModifiedBy As String
            Get
                Return _lastModifiedBy
            End Get
        End Property
        Private _lastModifiedBy As String

        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return _lastModifiedOn
            End Get
        End Property
        Private _lastModifiedOn As Date

        ''' <summary>
        ''' Number of the stocktake's lines whose IsCounted flag is 1, as counted by the list query.
        ''' </summary>
        Public ReadOnly Property LineCountTicked As Integer
            Get
                Return _lineCountTicked
            End Get
        End Property
        Private _lineCountTicked As Integer

        Public ReadOnly Property LineCountTotal As Integer
            Get
                Return _lineCountTotal
            End Get
        End Property
        Private _lineCountTotal As Integer

        ''' <summary>
        ''' Recomputed on every read rather than loaded. Integer "/" in VB gives a Double, so the
        ''' ratio keeps its fraction and CInt rounds it: 1 of 3 gives 33.33 and returns 33, 2 of 3
        ''' gives 66.67 and returns 67. A total of zero returns 0 and so avoids dividing by zero.
        ''' </summary>
        Public ReadOnly Property PercentageComplete As Integer
            Get
                If _lineCountTotal > 0 Then
                    _percentageComplete = CInt(_lineCountTicked / _lineCountTotal * 100)
                Else
                    _percentageComplete = 0
                End If

                Return _percentageComplete
            End Get
        End Property
        Private _percentageComplete As Integer


        ''' <summary>
        ''' Returns the raw counts as text, such as "7 / 20"; the string passed to String.Format has
        ''' no placeholders, so it comes back as built.
        ''' </summary>
        Public ReadOnly Property PercentageCompleteSummary As String
            Get
                Return String.Format(CStr(_lineCountTicked) & " / " & CStr(_lineCountTotal))
            End Get
        End Property
        Private _percentageCompleteSummary As String


#End Region

#Region " Factory Methods "
        Private Sub New()
            ' require use of factory methods
        End Sub
        ''' <summary>
        ''' Called by StocktakeInfoList once per reader row; FetchChild routes to Child_Fetch with
        ''' the reader still on the current row.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As StocktakeInfo
            Return DataPortal.FetchChild(Of StocktakeInfo)(dr)
        End Function
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads only the current row and never advances the reader. LocationCode,
        ''' LocationDescription, LineCountTicked and LineCountTotal are aliases made by the list
        ''' query, so renaming them there breaks this method.
        ''' </summary>
        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
            With dr
                Me._id = .GetInteger("StocktakeId")
                Me._stocktakeNumber = .GetString("StocktakeNumber")
                Me._Description = .GetString("Description")
                Me._userId = .GetInteger("UserId")
                Me._IsPosted = .GetBoolean("IsPosted")
                Me._TransactionDate = .GetDateTime("TransactionDate")
                Me._CountedOn = .GetDateTime("CountedOn")
                Me._StartBatchNo = .GetInteger("StartBatchNo")
                Me._LocationId = .GetInteger("LocationId")
                ' Produces, for example, "MAIN (Main store)" from Code "MAIN" and Description
                ' "Main store".
                Me._Location = String.Format("{0} ({1})", .GetString("LocationCode"), .GetString("LocationDescription"))

                Me._IncludeLot = .GetBoolean("IncludeLot")
                Me._IncludeSerial = .GetBoolean("IncludeSerial")
                Me._IncludeInActive = .GetBoolean("IncludeInactive")

                ' For a stocktake with no lines, both subqueries return no row, because GROUP BY
                ' over zero rows yields nothing, so the columns come back NULL.
                Me._lineCountTicked = .GetInteger("LineCountTicked")
                Me._lineCountTotal = .GetInteger("LineCountTotal")

                Me._createdBy = .GetString("CreatedBy")
                Me._createdOn = .GetDateTime("CreatedOn")
                Me._lastModifiedBy = .GetString("LastModifiedBy")
                Me._lastModifiedOn = .GetDateTime("LastModifiedOn")

            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only list of StocktakeInfo children, filled only by the parameterless fetch below.
    ''' </summary>
    <Serializable()>
    Public Class StocktakeInfoList
        Inherits CalvefenReadOnlyListBase(Of StocktakeInfoList, StocktakeInfo)

#Region " Factory Methods "
        Private Sub New()
            ' require use of factory methods
        End Sub
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Root fetch without criteria; it returns every stocktake whose IsPosted is 0.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            ' The list must be writable for Add to succeed, and turning off list-changed events
            ' stops a notification for each added row; both are restored at the end.
            Me.IsReadOnly = False
            RaiseListChangedEvents = False

            ' Both Using blocks dispose the command and the connection manager even when the query
            ' throws.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    ' The placeholders in the query are filled only with fixed identifiers.
                    ' COUNT(IsCounted) with IsCounted = 1 gives the ticked lines, and the second
                    ' subquery counts all lines with a non-null IsCounted. The LEFT OUTER JOIN
                    ' keeps stocktakes that have no matching location.
                    cmd.CommandType = CommandType.Text

                    'Get all non posted stocktakes
                    cmd.CommandText = String.Format("SELECT  S.*, L.{5} AS LocationCode, L.{6} AS LocationDescription, " &
                                                    "(SELECT COUNT({0}) AS tickedlines " &
                                                    "FROM {1} AS stkl1 " &
                                                    "WHERE {2} = S.{2} " &
                                                    "AND {0} = 1 " &
                                                    "GROUP BY {2}) AS LineCountTicked, " &
                                                    "(SELECT COUNT({0}) AS  totallines " &
                                                    "FROM {1} AS stkl2 " &
                                                    "WHERE {2} = S.{2} " &
                                                    "            GROUP BY {2}) AS LineCountTotal " &
                                                    "  FROM {3} AS S " &
                                                    "LEFT OUTER JOIN {7} L ON L.{8} = S.{9} " &
                                                    "WHERE {4} = 0",
                                                    "IsCounted",
                                                    "[ic].[StocktakeLine]",
                                                    "StocktakeId",
                                                    "[ic].[Stocktake]",
                                                    "IsPosted",
                                                    "Code",
                                                    "Description",
                                                    "[ic].[Location]",
                                                    "LocationId", "LocationId")
                    ' The reader is closed before the command and the connection; each row becomes
                    ' one child through GetObject.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(StocktakeInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Locks the list again so callers cannot add or remove items.
            Me.IsReadOnly = True

            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
