' Builds the read-only list of journal lines posted to one account between two dates. GetList
' packs the arguments into a private criteria object, and the data portal passes it to
' DataPortal_Fetch. That method runs a text query joining journal lines to their headers and wraps
' each row in a JournalLineInfo.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core


Namespace GeneralLedger.Enquiry

    <Serializable>
    Public Class JournalLineInfoList : Inherits CalvefenReadOnlyListBase(Of JournalLineInfoList, JournalLineInfo)

        <Serializable>
        Private Class JournalTransactionViewCriteria : Inherits CriteriaBase
            ''' <summary>
            ''' The parameter order here is start, end, account, unlike GetList; GetList passes them
            ''' by name, so the order cannot get mixed up.
            ''' </summary>
            Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal accountId As Integer)
                _startDate = startDate
                _endDate = endDate
                _accountId = accountId
            End Sub

            Private _startDate As Date

            Public ReadOnly Property StartDate As Date
                Get
                    Return _startDate
                End Get
            End Property

            Private _endDate As Date

            Public ReadOnly Property EndDate As Date
                Get
                    Return _endDate
                End Get
            End Property

            Private _accountId As Integer

            Public ReadOnly Property AccountId As Integer
                Get
                    Return _accountId
                End Get
            End Property


        End Class

#Region " Constructor "

        Private Sub New()

        End Sub

#End Region

#Region " Business Logic "

#End Region

#Region " Data Access Portal "

        Friend Shared Function GetList(ByVal accountId As Integer, ByVal startDate As Date, ByVal endDate As Date) As JournalLineInfoList
            Return DataPortal.Fetch(Of JournalLineInfoList)(New JournalTransactionViewCriteria(startDate:=startDate, endDate:=endDate, accountId:=accountId))
        End Function

        ''' <summary>
        ''' Unlocks the read-only list and mutes change events while rows are added, then restores
        ''' both once the reader is done.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As JournalTransactionViewCriteria)
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' String.Format inserts only table and column names, all of them constants;
                    ' the account and dates go in as parameters. Both date bounds are inclusive,
                    ' and only headers with IsPosted = 1 match, so unposted journals never appear.
                    ' The header Description is aliased as JournalDescription for JournalLineInfo
                    ' to read.
                    cmd.CommandText = String.Format("SELECT L.*, H.*, H.{0} AS JournalDescription  
                                FROM {1} L 
                               INNER JOIN {2} H 
                                  ON L.{3} = H.{4} 
                               WHERE L.{5} = @AccountId 
                                 AND L.{6} >= @StartDate 
                                 AND L.{7} <= @EndDate 
                                 AND H.{8} = 1", "Description", "[gl].[JournalLineExpanded]", "[gl].[Journal]", "JournalId", "JournalId", "AccountId", "TransactionDate", "TransactionDate", "IsPosted")

                    cmd.Parameters.AddWithValue("@AccountId", criteria.AccountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Rows become items in the order the database returns them, since the query
                    ' has no ORDER BY; an empty result leaves the list empty.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(JournalLineInfo.GetObject(edr))
                        End While
                    End Using
                End Using

            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
