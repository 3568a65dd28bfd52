' Runs the periodic bill wizard stored procedure with a date and six criteria strings and turns
' each returned row into a PeriodicBillWizardInfo. GetList is its public entry point and is called
' by PeriodicBillWizard.BuildPeriodicBillWizardList.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Transaction

    <Serializable()> _
    Public Class PeriodicBillWizardInfoList
        Inherits CalvefenBusinessListBase(Of PeriodicBillWizardInfoList, PeriodicBillWizardInfo)

#Region " Constructors "

        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Factory Methods "

        Public Shared Function GetList(transactionDate As Date, schedules As String, customers As String, groups As String, sortCodes As String, industries As String, territories As String) As PeriodicBillWizardInfoList
            ' Fetched as a child list so it can sit on the wizard's SourceList property; CSLA
            ' passes the seven arguments on to Child_Fetch.
            Return DataPortal.FetchChild(Of PeriodicBillWizardInfoList)(transactionDate, schedules, customers, groups, sortCodes, industries, territories)
        End Function

        Private Sub Child_Fetch(transactionDate As Date, schedules As String, customers As String, groups As String, sortCodes As String, industries As String, territories As String)
            ' List-changed events are switched off while rows are added, so no event fires for
            ' each added row, and they are turned back on once loading is done.
            Me.RaiseListChangedEvents = False
            Using connection = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = connection.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getPeriodicBillWizard]"
                    cmd.Parameters.AddWithValue("@TransactionDate", transactionDate)
                    ' Each criteria string goes to the procedure as a table-valued parameter
                    ' through the AddTableParameter extension.
                    cmd.Parameters.AddTableParameter("@ScheduleId", schedules)
                    cmd.Parameters.AddTableParameter("@CustomerId", customers)
                    cmd.Parameters.AddTableParameter("@GroupId", groups)
                    cmd.Parameters.AddTableParameter("@SortCodeId", sortCodes)
                    cmd.Parameters.AddTableParameter("@IndustryId", industries)
                    cmd.Parameters.AddTableParameter("@TerritoryId", territories)
                    ' Each row read becomes one item, kept in reader order, and a query with no
                    ' rows leaves the list empty. The Using blocks dispose the reader, command and
                    ' connection manager in turn.
                    Using edr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(PeriodicBillWizardInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
