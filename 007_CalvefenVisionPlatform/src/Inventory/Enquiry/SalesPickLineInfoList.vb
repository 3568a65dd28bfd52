' Loads a read-only list of sales pick lines for one product between two dates. GetList packs the
' id, dates and structured flag into a criteria object and calls the data portal. The fetch picks
' one of two stored procedures by the flag, reads each row and turns it into a SalesPickLineInfo.
' The list is unlocked, and its change events muted, only while rows are added.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient

Namespace Inventory.Enquiry

<Serializable()> _
Public Class SalesPickLineInfoList
    Inherits CalvefenReadOnlyListBase(Of SalesPickLineInfoList, SalesPickLineInfo)

#Region " Factory Methods "

    Private Sub New()
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Friend limits callers to the same assembly; StructuredProduct defaults to False, which
    ''' selects the plain product procedure.
    ''' </summary>
    Friend Shared Function GetList(AccountId As Integer, StartDate As DateTime, EndDate As DateTime, Optional ByVal StructuredProduct As Boolean = False) As SalesPickLineInfoList
        Return DataPortal.Fetch(Of SalesPickLineInfoList)(New ProductTransactionViewCriteria(StartDate, EndDate, AccountId, StructuredProduct))
    End Function


#End Region

#Region " Server Code "

    Private Sub DataPortal_Fetch(ByVal criteria As ProductTransactionViewCriteria)

        ' Adding is refused while the list is read-only, so the lock is lifted for the load and
        ' restored afterwards.
        Me.IsReadOnly = False

        ' Muted so that bound consumers do not receive one change event per added row.
        Me.RaiseListChangedEvents = False
        Using Ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)


            Using cmd As SqlCommand = Ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure

                ' The same id goes to a differently named parameter in each procedure, while the
                ' dates are passed unchanged in both cases.
                If criteria.StructuredProduct Then
                    cmd.CommandText = "[ic].[getStructuredProductSalesPickHistory]"
                    cmd.Parameters.AddWithValue("@StructuredProductId", criteria.AccountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                Else
                    cmd.CommandText = "[ic].[getProductSalesPickHistory]"
                    cmd.Parameters.AddWithValue("@PRODUCTId", criteria.AccountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                End If


                ' Rows are added in the order the procedure returns them, one item per row; the
                ' reader closes before the command and connection context are disposed.
                Using dr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While dr.Read
                        Me.Add(SalesPickLineInfo.GetObject(dr))
                    End While
                End Using
            End Using
        End Using

        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

#Region " Criteria "
    ''' <summary>
    ''' The constructor takes start, end and id in that order, unlike GetList, which takes the id
    ''' first.
    ''' </summary>
    <Serializable()> _
    Private Class ProductTransactionViewCriteria
        Inherits CriteriaBase

        Private _StartDate As DateTime

        Public ReadOnly Property StartDate() As DateTime
            Get
                Return _StartDate
            End Get
        End Property

        Private _EndDate As DateTime
        Public ReadOnly Property EndDate() As DateTime
            Get
                Return _EndDate
            End Get
        End Property

        Private _accountId As Integer
        Public ReadOnly Property AccountId() As Integer
            Get
                Return _accountId
            End Get
        End Property

        Private _StructuredProduct As Boolean
        Public ReadOnly Property StructuredProduct() As Boolean
            Get
                Return _StructuredProduct
            End Get
        End Property

        Public Sub New(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal accountId As Integer, Optional ByVal StructuredProduct As Boolean = False)
            _StartDate = startDate
            _EndDate = endDate
            _accountId = accountId
            _StructuredProduct = StructuredProduct
        End Sub

    End Class

#End Region

End Class

End Namespace
