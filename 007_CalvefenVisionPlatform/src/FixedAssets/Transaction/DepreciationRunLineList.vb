' Holds the lines of a depreciation run as a child list, filled either by a stored procedure that
' calculates a depreciation book's depreciation up to a date, or by reading rows from a reader the
' parent passes in. As each line is added, it is also indexed by fixed asset id in a dictionary.
' LineSummary reads that index rather than the list, so it totals lines that were loaded by the
' two loading handlers. The factory methods reach those handlers through the CSLA data portal, and
' RootParent exposes the parent as the run transaction.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets.Transaction

    ''' <summary>
    ''' Contains all depreciation run line records
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class DepreciationRunLineList
        Inherits CalvefenBusinessListBase(Of DepreciationRunLineList, DepreciationRunLine)
        Implements IDepreciationRunTransactionLineList

#Region " Business Methods "

        ' Declarations
        Private _fixedAssetRecords As New Dictionary(Of Integer, List(Of DepreciationRunLine))

        ''' <summary>
        ''' Runs rule checks on each line, iterating over a snapshot of the list taken by ToList.
        ''' </summary>
        Friend Sub CheckRules()
            Me.ToList.ForEach(Sub(obj) obj.CheckRules())
        End Sub

        ''' <summary>
        ''' Calculates the total depreciation for a fixed asset at the given line
        ''' </summary>
        ''' <param name="FixedAssetId"></param>
        ''' <param name="LineNo"></param>
        ''' <param name="TransactionDate"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' Only lines up to the given line and transaction date are included</remarks>
        Friend Function LineSummary(ByVal FixedAssetId As Integer, LineNo As Integer, ByVal TransactionDate As Date) As Decimal
            If _fixedAssetRecords.ContainsKey(FixedAssetId) = True Then
                Return _fixedAssetRecords.Item(FixedAssetId).Where(Function(obj) _
                    obj.LineNo <= LineNo _
                    AndAlso obj.TransactionDate <= TransactionDate).Sum(Function(obj) obj.Amount)
            End If
            ' An asset with no indexed lines totals zero rather than raising an error.
            Return 0
        End Function

        ''' <summary>
        ''' Adds the line record to the fixed asset record library for the fixed asset
        ''' </summary>
        ''' <param name="line"></param>
        Private Sub AddFixedAssetRecord(ByVal line As DepreciationRunLine)
            ' The first line for an asset creates its list and later lines are appended, so each
            ' asset's list keeps the order the lines were loaded in.
            If Not _fixedAssetRecords.ContainsKey(line.FixedAssetId) Then
                _fixedAssetRecords.Add(line.FixedAssetId, New List(Of DepreciationRunLine) From {line})
            Else
                _fixedAssetRecords.Item(line.FixedAssetId).Add(line)
            End If
        End Sub

#End Region

#Region " Factory Methods "
        Private Sub New()
            'force use of factory methods
        End Sub

        Friend Shared Function NewList() As DepreciationRunLineList
            ' The data portal picks the handler by its arguments, so this call runs the
            ' parameterless Child_Create.
            Return DataPortal.CreateChild(Of DepreciationRunLineList)()
        End Function

        Friend Shared Function GetList(ByVal edr As Core.Data.ExtendedSafeDataReader) As DepreciationRunLineList
            ' Runs Child_Fetch, which reads the remaining rows of the reader the caller already
            ' positioned.
            Return DataPortal.FetchChild(Of DepreciationRunLineList)(edr)
        End Function

        Friend Shared Function CalculateList(ByVal DepreciationBookId As Integer, ByVal DepreciationTo As Date) As DepreciationRunLineList
            ' Runs the two-argument Child_Create, which calculates the lines in the database
            ' instead of loading saved ones.
            Return DataPortal.CreateChild(Of DepreciationRunLineList)(DepreciationBookId, DepreciationTo)
        End Function

        Private Overloads Sub Child_Create()
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(ByVal DepreciationBookId As Integer, ByVal DepreciationTo As Date)
            ' ListChanged events are turned off while rows are added one by one and turned back on
            ' once loading is done.
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    With cmd
                        ' Uses the report command timeout instead of the connection default for
                        ' this procedure call.
                        .CommandTimeout = Database.DefaultReportCommandTimeOut
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[fa].[calculateFixedAssetBookDepreciation]"
                        .Parameters.AddWithValue("@DepreciationBookId", DepreciationBookId)
                        .Parameters.AddWithValue("@DepreciationTo", DepreciationTo)

                        Using dr = New Core.Data.ExtendedSafeDataReader(.ExecuteReader())
                            Do While dr.Read
                                ' Calculated rows are built with NewObject, while Child_Fetch
                                ' builds stored rows with GetObject.
                                Dim line = DepreciationRunLine.NewObject(dr)
                                Me.Add(line)
                                Call AddFixedAssetRecord(line)
                            Loop
                        End Using
                    End With
                End Using
            End Using

            Me.RaiseListChangedEvents = True
            ' The base Child_Create is called only after all calculated lines have been added and
            ' indexed.
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            Me.RaiseListChangedEvents = False

            Try
                While edr.Read
                    Dim line = DepreciationRunLine.GetObject(edr)
                    Me.Add(line)
                    Call AddFixedAssetRecord(line)
                End While
            Finally
                ' Finally turns events back on even if reading a row throws.
                Me.RaiseListChangedEvents = True
            End Try

        End Sub
#End Region

        ''' <summary>
        ''' Gets a direct reference to the root transaction
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property RootParent As IDepreciationRunTransaction Implements IDepreciationRunTransactionLineList.RootParent
            Get
                ' Returns Nothing when there is no parent or when the parent does not implement
                ' IDepreciationRunTransaction.
                Return TryCast(Me.Parent, IDepreciationRunTransaction)
            End Get
        End Property

    End Class

End Namespace
