' Loads the bank transfer lines for one bank and a date range into a CSLA child list, using the
' cb.getBankTransferList stored procedure. GetList wraps its three arguments in a private criteria
' object and passes it to the data portal, which calls Child_Fetch. Child_Fetch runs the procedure
' and turns each reader row into a BankTransferLine through BankTransferLine.GetObject. NewList
' instead returns an empty list without touching the database.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace Cashbook.Transaction
    ''' <summary>
    ''' Class for Bank Transfer
    ''' </summary>
    <Serializable()> _
    Public Class BankTransferLineList
        Inherits CalvefenBusinessListBase(Of BankTransferLineList, BankTransferLine)

#Region " Constructors "
        ''' <summary>
        ''' Private so that lists come only from NewList, GetList or the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function NewList() As BankTransferLineList
            Return DataPortal.CreateChild(Of BankTransferLineList)()
        End Function

        ''' <summary>
        ''' Public entry point, but it uses FetchChild, so the fetch runs in the caller's process
        ''' rather than through a remote data portal.
        ''' </summary>
        Public Shared Function GetList(ByVal BankId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As BankTransferLineList
            Return DataPortal.FetchChild(Of BankTransferLineList)(New BankTransferCriteria(BankId, StartDate, EndDate))
        End Function
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Fetches the bank transfer lines from the data source.
        ''' </summary>
        Private Sub Child_Fetch(ByVal criteria As BankTransferCriteria)

            ' List change notifications are suspended while rows are added, so listeners are not
            ' notified once per Add. They are switched back on after the loop.
            Me.RaiseListChangedEvents = False
            ' The connection comes from the company connection manager for the Platform connection
            ' type and is released when this Using block ends.
            Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cn.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cb].[getBankTransferList]"
                    ' BankId, StartDate and EndDate are passed unchanged; any date inclusivity or
                    ' filtering is decided by the stored procedure.
                    cmd.Parameters.AddWithValue("@BankId", criteria.BankId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader())
                        ' Each Read moves to the next row before GetObject copies it. A result
                        ' with no rows leaves the list empty.
                        While edr.Read()
                            Me.Add(BankTransferLine.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using
            Me.RaiseListChangedEvents = True

        End Sub


        ''' <summary>
        ''' Immutable carrier for the fetch arguments. Because it is private, only GetList can build
        ''' one.
        ''' </summary>
        Private Class BankTransferCriteria
            Inherits CriteriaBase
            Private _bankId As Integer

            Private _StartDate As Date
            Private _EndDate As Date
            Public ReadOnly Property BankId() As Integer
                Get
                    Return _bankId
                End Get
            End Property
            Public ReadOnly Property StartDate() As Date
                Get
                    Return _StartDate
                End Get
            End Property
            Public ReadOnly Property EndDate() As Date
                Get
                    Return _EndDate
                End Get
            End Property
            Public Sub New(ByVal bankId As Integer, ByVal StartDate As Date, ByVal EndDate As Date)
                _bankId = bankId
                _StartDate = StartDate
                _EndDate = EndDate


            End Sub
        End Class

#End Region

    End Class

End Namespace
