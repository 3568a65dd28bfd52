' Builds a read-only aging summary of one customer's outstanding balance. GetObject passes the id
' through the CSLA data portal, which creates an instance and calls the private DataPortal_Fetch
' on it. That fetch runs one aggregate query over the dr.TransactionAging table function, as of
' the current date, and copies the single result row into the read-only fields. The id serves as
' both the object's Id and the customer id in the query.
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors

    <Serializable()>
    Public NotInheritable Class TransactionAgingDetailInfo
        Inherits CalvefenReadOnlyBase(Of TransactionAgingDetailInfo)

#Region " Business Properties and Methods "

#Region " Properties "

        Private _Id As Integer = 0
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        ''' <summary>
        ''' All amounts come from ForeignOutstanding, so they are in the transaction currency, not a
        ''' converted base amount.
        ''' </summary>
        Private _Current As Decimal = 0
        Public ReadOnly Property Current() As Decimal
            Get
                Return Me._Current
            End Get
        End Property

        Private _Age1 As Decimal = 0
        Public ReadOnly Property Age1() As Decimal
            Get
                Return _Age1
            End Get
        End Property

        Private _Age2 As Decimal = 0
        Public ReadOnly Property Age2() As Decimal
            Get
                Return _Age2
            End Get
        End Property

        Private _Age3 As Decimal = 0
        Public ReadOnly Property Age3() As Decimal
            Get
                Return _Age3
            End Get
        End Property

        Private _Age4 As Decimal = 0
        Public ReadOnly Property Age4() As Decimal
            Get
                Return _Age4
            End Get
        End Property

        Private _Future As Decimal = 0
        Public ReadOnly Property Future() As Decimal
            Get
                Return _Future
            End Get
        End Property

        Private _Total As Decimal = 0
        Public ReadOnly Property Total() As Decimal
            Get
                Return _Total
            End Get
        End Property

#End Region

#End Region

#Region "Authorization Rules"


#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Blocks outside creation, so the fields are filled only by DataPortal_Fetch.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
        End Sub

        Public Shared Function GetObject(Id As Integer) As TransactionAgingDetailInfo

            Return Csla.DataPortal.Fetch(Of TransactionAgingDetailInfo)(New Csla.SingleCriteria(Of TransactionAgingDetailInfo, Integer)(Id))

        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of TransactionAgingDetailInfo, Integer))

            ' Id is taken from the criteria, not the query, so it always equals the requested
            ' customer id.
            _Id = criteria.Value

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' AgePeriod 0 goes to Current, 1 to 4 to the age buckets, and any negative
                    ' value to Future. A row with AgePeriod 5 and 100 outstanding adds 100 to
                    ' Total but to no bucket, so the buckets can sum to less than Total.
                    cmd.CommandText = "SELECT SUM(IIF(AgePeriod = 0, ForeignOutstanding,0)) AS [Current],
SUM(IIF(AgePeriod = 1, ForeignOutstanding,0)) AS [Age1],
SUM(IIF(AgePeriod = 2, ForeignOutstanding,0)) AS [Age2],
SUM(IIF(AgePeriod = 3, ForeignOutstanding,0)) AS [Age3],
SUM(IIF(AgePeriod = 4, ForeignOutstanding,0)) AS [Age4],
SUM(IIF(AgePeriod < 0, ForeignOutstanding,0)) AS [Future],
SUM(ForeignOutstanding) AS [Total] 
FROM [dr].[TransactionAging](@CustomerId,NULL,GETDATE(),NULL,NULL)"

                    cmd.Parameters.AddWithValue("@CustomerId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' An aggregate with no GROUP BY returns exactly one row, so this loop body
                        ' runs once.
                        While dr.Read
                            Me._Current = dr.GetDecimal("Current")
                            Me._Age1 = dr.GetDecimal("Age1")
                            Me._Age2 = dr.GetDecimal("Age2")
                            Me._Age3 = dr.GetDecimal("Age3")
                            Me._Age4 = dr.GetDecimal("Age4")
                            Me._Future = dr.GetDecimal("Future")
                            Me._Total = dr.GetDecimal("Total")
                        End While
                    End Using
                End Using
            End Using

        End Sub

#End Region

    End Class

End Namespace
