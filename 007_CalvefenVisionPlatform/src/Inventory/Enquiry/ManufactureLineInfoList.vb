' Loads a read-only list of manufacture history lines for one account, date window, object type
' and transaction type by running a stored procedure on the platform connection. The friend
' GetList factory packs its arguments into a private serializable criteria object and passes it to
' the CSLA data portal. The data portal then calls the DataPortal_Fetch overload whose parameter
' matches that criteria type. The fetch unlocks the list and silences change notifications, adds
' one ManufactureLineInfo per reader row, then locks the list and turns notifications back on, so
' callers receive a fully loaded, read-only collection.
Imports Csla

Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class ManufactureLineInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of ManufactureLineInfoList, ManufactureLineInfo)

#Region " Factory Methods "
        ''' <summary>
        ''' Private so that instances are only built by the data portal through GetList.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' The criteria constructor takes the dates before the account id, so GetList reorders its
        ''' arguments when building it.
        ''' </summary>
        Friend Shared Function GetList(ByVal accountId As Integer, startDate As DateTime, endDate As DateTime, ObjectTypeId As Core.Enumerations.ObjectType, TransactionTypeId As Core.Enumerations.TransactionType) As ManufactureLineInfoList
            Return DataPortal.Fetch(Of ManufactureLineInfoList)(New ProductTransactionViewCriteria(startDate, endDate, accountId, ObjectTypeId, TransactionTypeId))
        End Function

#End Region

#Region " Server-Side Code "

        ''' <summary>
        ''' Marked serializable so it can travel with the fetch request; its type is what selects
        ''' the DataPortal_Fetch overload below.
        ''' </summary>
        <Serializable()> _
        Private Class ProductTransactionViewCriteria
            Inherits CriteriaBase

            Private _startDate As DateTime
            Private _endDate As DateTime
            Private _accountId As Integer
            Private _ObjectTypeId As Core.Enumerations.ObjectType
            Private _TransactionTypeId As Core.Enumerations.TransactionType

            Public ReadOnly Property StartDate() As DateTime
                Get
                    Return _startDate
                End Get

            End Property

            Public ReadOnly Property EndDate() As DateTime
                Get
                    Return _endDate
                End Get

            End Property

            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _accountId
                End Get

            End Property

            Public ReadOnly Property ObjectTypeId() As Core.Enumerations.ObjectType
                Get
                    Return _ObjectTypeId
                End Get
            End Property
            Public ReadOnly Property TransactionTypeId() As Core.Enumerations.TransactionType
                Get
                    Return _TransactionTypeId
                End Get
            End Property

            Public Sub New(ByVal startDate As DateTime, endDate As DateTime, ByVal accountId As Integer, ObjectTypeId As Core.Enumerations.ObjectType, TransactionTypeId As Core.Enumerations.TransactionType)
                _startDate = startDate
                _endDate = endDate
                _accountId = accountId
                _ObjectTypeId = ObjectTypeId
                _TransactionTypeId = TransactionTypeId
            End Sub
        End Class
        ''' <summary>
        ''' Load list from data source
        ''' </summary>
        ''' <param name="criteria"></param>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProductTransactionViewCriteria)
            ' The list is read-only once loaded, so it must be unlocked before Add; notifications
            ' are off so bound consumers do not get one change event per row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[getManufactureHistoryLines]"
                    ' The account id is sent under the parameter name @Id, not an account-specific
                    ' name.
                    cmd.Parameters.AddWithValue("@Id", criteria.AccountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    cmd.Parameters.AddWithValue("@ObjectType", criteria.ObjectTypeId)
                    cmd.Parameters.AddWithValue("@TransactionType", criteria.TransactionTypeId)

                    ' Each row is read through the extended safe reader by
                    ' ManufactureLineInfo.GetObject; an empty result set simply leaves the list
                    ' empty.
                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Me.Add(ManufactureLineInfo.GetObject(dr))
                        Loop

                    End Using
                End Using
            End Using

            ' Relocks the list after loading so consumers cannot add or remove lines, then
            ' re-enables change events.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
