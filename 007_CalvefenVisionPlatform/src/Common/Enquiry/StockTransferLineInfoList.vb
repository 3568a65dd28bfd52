' Loads the read-only list of stock transfer lines for one record, a date range and an enquiry
' object type. GetList packs these into a private criteria object and asks the data portal to
' fetch. DataPortal_Fetch runs a stored procedure and turns each result row into a
' StockTransferLineInfo. The list's object type is passed to every child. The list is writable
' only while it is being filled.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Common.Enquiry

    <Serializable()> _
    Partial Public Class StockTransferLineInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of StockTransferLineInfoList, StockTransferLineInfo)

#Region " ReadOnlyBase Generated DataAccess Region"

#Region " Factory Methods "

        ''' <summary>
        ''' The accountId argument is the history object's Id. Note that the criteria constructor
        ''' takes the dates first and the id third.
        ''' </summary>
        Friend Shared Function GetList(ByVal accountId As Integer, ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal ObjectTypeId As ObjectType) As StockTransferLineInfoList

            Return DataPortal.Fetch(Of StockTransferLineInfoList) _
                                   (New ProductTransactionViewCriteria(startDate, endDate, accountId, ObjectTypeId))
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProductTransactionViewCriteria)
            ' Add is refused on a read-only list, so the flag is lifted during the fill.
            ' List-change events are switched off so no event fires per added line.
            IsReadOnly = False
            RaiseListChangedEvents = False
            ' The Using blocks dispose the command and the company connection for the Platform
            ' connection type once reading ends.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlCommand = ctx.Connection.CreateCommand()
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[ic].[getStockTransferHistoryLines]"
                    ' Parameter names must match the stored procedure's parameters; the ObjectType
                    ' enum is passed as the parameter value.
                    cm.Parameters.AddWithValue("@Id", criteria.AccountId)
                    cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    cm.Parameters.AddWithValue("@ObjectType", criteria.ObjectTypeId)
                    ' An empty result set leaves the list empty. Lines keep the order in which the
                    ' procedure returns them.
                    Using edr As New ExtendedSafeDataReader(cm.ExecuteReader())
                        While edr.Read()
                            ' Each child reads only the current row, so the Read loop alone moves
                            ' through the results.
                            Add(StockTransferLineInfo.GetObject(edr, criteria.ObjectTypeId))
                        End While
                    End Using
                End Using
            End Using
            ' Both flags are restored after the fill, so callers receive a read-only list that
            ' raises change events again.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

#Region " Criteria "

        ''' <summary>
        ''' A  Private Criteria for this object to ensure it can be used in both readonly and editable lists
        ''' </summary>
        ''' <remarks>Which cant be identified properly by the IReadOnlyResult on the Read only list</remarks>
        <Serializable()> _
        Private Class ProductTransactionViewCriteria
            Inherits CriteriaBase

            ''' <summary>
            ''' Set only by the constructor, so the criteria cannot change after it is created.
            ''' </summary>
            Private _startDate As DateTime
            Public ReadOnly Property StartDate() As DateTime
                Get
                    Return _startDate
                End Get
            End Property

            Private _endDate As DateTime
            Public ReadOnly Property EndDate() As DateTime
                Get
                    Return _endDate
                End Get
            End Property

            Private _accountId As Integer
            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _accountId
                End Get
            End Property

            Private _ObjectTypeId As ObjectType
            Public ReadOnly Property ObjectTypeId() As ObjectType
                Get
                    Return _ObjectTypeId
                End Get
            End Property


            ''' <summary>
            ''' Serializable with values fixed at construction, so the criteria can be carried
            ''' through the data portal to DataPortal_Fetch unchanged.
            ''' </summary>
            Public Sub New(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal accountId As Integer, ByVal ObjectTypeId As ObjectType)
                _startDate = startDate
                _endDate = endDate
                _accountId = accountId
                _ObjectTypeId = ObjectTypeId
            End Sub

        End Class

#End Region

#End Region

    End Class

End Namespace
