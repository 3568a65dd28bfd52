Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core

Namespace Service.Enquiry

  ''' <summary>
  ''' Read-only list of meter reading lines, one per result row, in the order the procedure returns
  ''' them.
  ''' </summary>
  <Serializable()> _
  Public Class MeterReadingLineInfoList
    Inherits CalvefenReadOnlyListBase(Of MeterReadingLineInfoList, MeterReadingLineInfo)

#Region " Constructors "

    Private Sub New()
      ' require use of factory methd
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function GetList(ByVal accountId As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal ObjectTypeId As Enumerations.ObjectType) As MeterReadingLineInfoList
      Return DataPortal.Fetch(Of MeterReadingLineInfoList)(New ServiceTransactionViewCriteria(startDate, endDate, accountId, ObjectTypeId))
    End Function

#End Region

#Region " Criteria "

    <Serializable()> _
    Private Class ServiceTransactionViewCriteria
      Inherits CriteriaBase

      Private _startDate As Date
      Public ReadOnly Property StartDate() As Date
        Get
          Return _startDate
        End Get
      End Property

      Private _endDate As Date
      Public ReadOnly Property EndDate() As Date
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

      Private _ObjectTypeId As Enumerations.ObjectType
      Public ReadOnly Property ObjectTypeId() As Enumerations.ObjectType
        Get
          Return _ObjectTypeId
        End Get
      End Property

      Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal accountId As Integer, ByVal ObjectTypeId As Enumerations.ObjectType)
        _startDate = startDate
        _endDate = endDate
        _accountId = accountId
        _ObjectTypeId = ObjectTypeId
      End Sub

    End Class

#End Region

#Region " Data Access "

    Private Sub DataPortal_Fetch(ByVal criteria As ServiceTransactionViewCriteria)
      ' Add is refused while the list is read-only, and list change events are held back during
      ' the bulk load. Both are restored after the reader is drained.
      Me.IsReadOnly = False
      RaiseListChangedEvents = False

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = System.Data.CommandType.StoredProcedure
          cmd.CommandText = "[sv].[getMeterReadingHistoryLines]"
          cmd.Parameters.AddWithValue("@Id", criteria.AccountId)
          cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
          cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
          cmd.Parameters.AddWithValue("@ObjectType", criteria.ObjectTypeId)
          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())
            ' No rows gives an empty list, not Nothing, so LineList does not refetch on every
            ' read.
            While edr.Read()

              Add(MeterReadingLineInfo.GetObject(edr, criteria.ObjectTypeId))

            End While
          End Using
        End Using
      End Using

      Me.IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
