' Loads the offset headers for one supplier over a date range. GetList puts the supplier id and
' the two dates into a private criteria object and sends it through the CSLA data portal, which
' calls DataPortal_Fetch. DataPortal_Fetch runs the cr.getOffsetHeaders stored procedure and turns
' each returned row into an OffsetHeaderInfo. The list is writable only while it is being filled.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Csla.Data

Namespace Creditors.Enquiry

    <Serializable()> _
    Public Class OffsetHeaderInfoList
        Inherits CalvefenReadOnlyListBase(Of OffsetHeaderInfoList, OffsetHeaderInfo)

#Region " Criteria "

        ''' <summary>
        ''' The criteria class is private, so only GetList can build it. Its values are fixed by the
        ''' constructor.
        ''' </summary>
        <Serializable()> _
        Private Class OffsetViewCriteria
            Inherits CriteriaBase

            Private _startDate As DateTime
            Private _endDate As DateTime
            Private _supplierId As Integer

            Public ReadOnly Property StartDate As DateTime
                Get
                    Return _startDate
                End Get
            End Property

            Public ReadOnly Property EndDate As DateTime
                Get
                    Return _endDate
                End Get
            End Property

            Public ReadOnly Property SupplierId As Integer
                Get
                    Return _supplierId
                End Get
            End Property

            Public Sub New(startDate As DateTime, endDate As DateTime, supplierId As Integer)
                _startDate = startDate
                _endDate = endDate
                _supplierId = supplierId
            End Sub

        End Class

#End Region

#Region " Constructors "

        Private Sub New()
            ' prevent direct creation
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The argument order changes here: Id is passed last, as supplierId, so it is the supplier
        ''' key and not a transaction id.
        ''' </summary>
        Friend Shared Function GetList(ByVal Id As Integer, startDate As DateTime, endDate As DateTime) As OffsetHeaderInfoList
            Return DataPortal.Fetch(Of OffsetHeaderInfoList)(New OffsetViewCriteria(startDate, endDate, Id))
        End Function

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch(ByVal criteria As OffsetViewCriteria)
            ' Read-only is lifted so that Add can run. ListChanged is muted so bound controls do
            ' not refresh once for each row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getOffsetHeaders]"

                    ' The parameter names must match those of the stored procedure.
                    cmd.Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Each Read moves to the next row before GetObject copies it. A result with no
                    ' rows leaves the list empty.
                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read()
                            Add(OffsetHeaderInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            ' Both flags are restored only after the reader, command and connection manager have
            ' been disposed.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
