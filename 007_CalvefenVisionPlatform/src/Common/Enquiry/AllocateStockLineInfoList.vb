' Builds a read-only list of allocation lines for a date range, a customer and a set of products.
' GetList wraps the filters in a private criteria object and passes it to DataPortal.FetchChild,
' which calls Child_Fetch. Child_Fetch runs a stored procedure on the platform connection and adds
' one child object for each returned row. The list is unlocked and its change notifications are
' silenced while it loads, then both are restored.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Utilities
Imports Calvefen.Vision.Platform.Extensions

Namespace Common.Enquiry

    <Serializable()> _
    Public NotInheritable Class AllocateStockLineInfoList
        Inherits CalvefenReadOnlyListBase(Of AllocateStockLineInfoList, AllocateStockLineInfo)

#Region " Business Methods "

#End Region

#Region " Authorisation Rules "

#End Region

#Region " Factory Methods "

        Private Sub New()

        End Sub

#End Region

#Region " Data Access "

#Region " Criteria "


        ''' <summary>
        ''' The criteria class is serializable so it can travel through the data portal. It carries
        ''' the filter values unchanged.
        ''' </summary>
        <Serializable()> _
        Private Class AllocateStockTransactionViewCriteria
            Inherits CriteriaBase

            Private _startDate As Date
            Private _endDate As Date
            Private _customerId As Integer
            ''' <summary>
            ''' The ProductIds list must not be Nothing, because Child_Fetch reads its Count.
            ''' </summary>
            Private _productIds As List(Of Integer)


            Public ReadOnly Property StartDate() As Date
                Get
                    Return _startDate
                End Get
            End Property

            Public ReadOnly Property EndDate() As Date
                Get
                    Return _endDate
                End Get
            End Property

            Public ReadOnly Property CustomerId() As Integer
                Get
                    Return _customerId
                End Get
            End Property

            Public ReadOnly Property ProductIds() As List(Of Integer)
                Get
                    Return _productIds
                End Get
            End Property


            Public Sub New(startDate As Date, endDate As Date, customerId As Integer, productIds As List(Of Integer))

                _startDate = startDate
                _endDate = endDate
                _customerId = customerId
                _productIds = productIds

            End Sub

        End Class

#End Region

        ''' <summary>
        ''' A CustomerId of 0 or an empty product list is not rejected. Child_Fetch sends the value
        ''' -2 in its place.
        ''' </summary>
        Friend Shared Function GetList(StartDate As Date, EndDate As Date, CustomerId As Integer, ProductId As List(Of Integer)) As AllocateStockLineInfoList

            Dim criteria = New AllocateStockTransactionViewCriteria(StartDate, EndDate, CustomerId, ProductId)
            Return DataPortal.FetchChild(Of AllocateStockLineInfoList)(criteria)

        End Function

        Private Sub Child_Fetch(criteria As AllocateStockTransactionViewCriteria)

            ' The read-only flag is lifted so Add can be used. Change events are turned off so
            ' bound controls are not notified once per row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.CommandText = "[ic].[getAllocateStockLines]"

                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Product ids are converted to strings and joined by
                    ' ToDelimeterSeparatedString using the separator "','". An empty list sends
                    ' "-2" instead.
                    cmd.Parameters.AddTableParameter("@ProductId", If(criteria.ProductIds.Count <> 0, criteria.ProductIds.ConvertAll(Of String)(Function(i) i.ToString()).ToDelimeterSeparatedString("','"), "-2"))
                    ' For example, a CustomerId of 0 is sent as "-2", and 42 is sent as "42".
                    cmd.Parameters.AddTableParameter("@CustomerId", If(criteria.CustomerId = 0, "-2", criteria.CustomerId.ToString))
                    ' This query always asks the procedure to leave out unallocated lines.
                    cmd.Parameters.AddWithValue("@ShowUnAllocated", False)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While edr.Read

                            ' Each row becomes one AllocateStockLineInfo. GetObject only reads the
                            ' current row and leaves advancing the reader to this loop.
                            Add(AllocateStockLineInfo.GetObject(edr))

                        End While

                    End Using

                End Using
            End Using

            ' Events are re-enabled first and the list is then locked again, returning it to its
            ' normal read-only state.
            Me.RaiseListChangedEvents = True
            Me.IsReadOnly = True

        End Sub

#End Region

    End Class

End Namespace
