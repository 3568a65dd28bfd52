' Fetches the offset headers for one customer within a date range and exposes them as a read-only
' list. GetList packs the customer id and the dates into a private criteria object. The CSLA data
' portal routes that object to DataPortal_Fetch, which runs the getOffsetHeaders stored procedure
' and builds one OffsetHeaderInfo per returned row. A result with no rows gives an empty list.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Interfaces
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Debtors.Enquiry
<Serializable()>
Public Class OffsetHeaderInfoList
    Inherits CalvefenReadOnlyListBase(Of OffsetHeaderInfoList, OffsetHeaderInfo)

    Private Sub New()
    End Sub


#Region " Criteria "

    ''' <summary>
    ''' Carries the fetch parameters through the data portal, and its type selects the
    ''' DataPortal_Fetch overload below.
    ''' </summary>
    <Serializable()> _
    Private Class OffsetViewCriteria
        Inherits CriteriaBase

        Public ReadOnly Property StartDate() As Date
            Get
                Return _startDate
            End Get
        End Property
        Private _startDate As Date

        Public ReadOnly Property EndDate() As Date
            Get
                Return _endDate
            End Get
        End Property
        Private _endDate As Date

        Public ReadOnly Property CustomerId() As Integer
            Get
                Return _CustomerId
            End Get
        End Property
        Private _CustomerId As Integer


        Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal customerId As Integer)
            _startDate = startDate
            _endDate = endDate
            _CustomerId = customerId
        End Sub

    End Class


#End Region

#Region " Factory Methods "
    ''' <summary>
    ''' Friend, so only code in this assembly can request the list. Id comes first here but goes
    ''' last into the criteria constructor, which takes the customer id as its third argument.
    ''' </summary>
    Friend Shared Function GetList(ByVal Id As Integer, ByVal startDate As Date, ByVal endDate As Date) As OffsetHeaderInfoList
        Return DataPortal.Fetch(Of OffsetHeaderInfoList)(New OffsetViewCriteria(startDate, endDate, Id))
    End Function
#End Region

#Region " Data Access "

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As OffsetViewCriteria)

        ' The list is read-only to callers, so it is opened for the Add calls below and closed
        ' again once loading ends.
        MyBase.IsReadOnly = False

        ' Stops a ListChanged event from firing for every added row during the load; events are
        ' turned back on at the end.
        RaiseListChangedEvents = False

        Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = _
            ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[dr].[getOffsetHeaders]"

                cmd.Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                ' Each Read moves to the next row, and GetObject copies that row into a new
                ' header. The reader is disposed before the command, and the command before the
                ' connection manager.
                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(OffsetHeaderInfo.GetObject(edr))
                    End While
                End Using
            End Using
        End Using

        MyBase.IsReadOnly = True

        RaiseListChangedEvents = True

    End Sub

#End Region

End Class
End Namespace
