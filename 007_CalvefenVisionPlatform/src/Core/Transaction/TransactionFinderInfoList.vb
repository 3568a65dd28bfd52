' Loads the transaction finder list for an account, filtered by date, transaction type, status,
' source type and users. GetList packs its arguments into a serializable FilterCriteria and passes
' it to the CSLA data portal, which calls DataPortal_Fetch with that criteria. The fetch runs a
' stored procedure and adds one TransactionFinderInfo per returned row. List change notifications
' are switched off while loading and switched back on afterwards.
Imports System.Data.SqlClient

Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace Core.Transaction

   <Serializable()>
   Public Class TransactionFinderInfoList
      Inherits CalvefenBusinessListBase(Of TransactionFinderInfoList, TransactionFinderInfo)

#Region " Factory Methods "

      Private Sub New()
         ' Require use of factory methods
      End Sub

      ''' <summary>
      ''' Account2 defaults to 0 and is passed to the procedure unchanged, so the procedure decides
      ''' what 0 means.
      ''' </summary>
      Friend Shared Function GetList(Account As Int32, TransactionDate? As DateTime, TransactionType As String, TransactionStatus As String, SourceTransactionType As String, Users As String, Optional Account2 As Int32 = 0) As TransactionFinderInfoList
         Return DataPortal.Fetch(Of TransactionFinderInfoList)(New FilterCriteria(Account, TransactionDate, TransactionType, TransactionStatus, SourceTransactionType, Users, Account2))
      End Function

#End Region

#Region "Data Access"

      ''' <summary>
      ''' Must be serializable because the criteria travels through the data portal to wherever the
      ''' fetch runs.
      ''' </summary>
      <Serializable()>
      Private Class FilterCriteria
         Inherits CriteriaBase

         Public ReadOnly Property AccountId As Integer
         Public ReadOnly Property AccountId2 As Integer
         Public ReadOnly Property TransactionDate As DateTime?
         Public ReadOnly Property TransactionType As String
         Public ReadOnly Property TransactionStatus As String
         Public ReadOnly Property SourceType As String
         Public ReadOnly Property Users As String

         Public Sub New(AccountId As Integer, TransactionDate? As DateTime, TransactionType As String, TransactionStatus As String, SourceTransactionType As String, Users As String, AccountId2 As Integer)
            _AccountId = AccountId
            _TransactionDate = TransactionDate
            _TransactionType = TransactionType
            _TransactionStatus = TransactionStatus
            _SourceType = SourceTransactionType
            _Users = Users
            _AccountId2 = AccountId2
         End Sub

      End Class

      Private Overloads Sub DataPortal_Fetch(criteria As FilterCriteria)
         RaiseListChangedEvents = False

         Using mgr = Platform.Core.Data.ConnectionManager.GetCompanyManager(Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = mgr.Connection.CreateCommand()
               cmd.CommandType = CommandType.StoredProcedure
               cmd.CommandText = "[trn].[getTransactionFinder]"
               cmd.Parameters.AddWithValue("@AccountId", criteria.AccountId)
               ' A missing date is sent as DBNull so that the procedure receives SQL NULL instead
               ' of a default date.
               cmd.Parameters.AddWithValue("@TransactionDate", IIf(criteria.TransactionDate.HasValue, criteria.TransactionDate, DBNull.Value))
               ' The four string filters go through the AddTableParameter extension rather than as
               ' plain scalar values.
               cmd.Parameters.AddTableParameter("@TransactionType", criteria.TransactionType)
               cmd.Parameters.AddTableParameter("@TransactionStatus", criteria.TransactionStatus)
               cmd.Parameters.AddTableParameter("@SourceTransactionType", criteria.SourceType)
               cmd.Parameters.AddTableParameter("@Users", criteria.Users)
               cmd.Parameters.AddWithValue("@AccountId2", criteria.AccountId2)
               Using drList As New Platform.Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                  While drList.Read()
                     ' Items are added in the order the procedure returns them, and each one is
                     ' built from the current reader row.
                     Add(TransactionFinderInfo.GetObject(drList))
                  End While
               End Using
            End Using
         End Using

         RaiseListChangedEvents = True
      End Sub

#End Region

   End Class

End Namespace
