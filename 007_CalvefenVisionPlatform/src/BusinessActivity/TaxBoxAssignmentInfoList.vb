' Loads a read-only list by running one text query against the platform company connection and
' turning each result row into a TaxBoxAssignmentInfo item through its GetObject factory. The
' query reads tax period rows joined to their tax year, with no filter or ordering. The list is
' unlocked and change notifications are switched off while rows are added, then both are restored
' after the reader, command and connection are disposed.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace BusinessActivity

    <Serializable()>
    Public Class TaxBoxAssignmentInfoList
        Inherits CalvefenReadOnlyListBase(Of TaxBoxAssignmentInfoList, TaxBoxAssignmentInfo)

#Region "Factory Methods"

        Public Sub New()
            'not intended to be called
        End Sub

#End Region

#Region "Data Access"

        Private Sub DataPortal_Fetch()
            ' The base list rejects Add while read-only, so this must be cleared before the loop
            ' adds rows.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT TP.TaxPeriodId, TP.TaxYearId, TP.Description, TP.PeriodNumber," & _
                                                    "        TP.StartDate, TP.EndDate, TP.Tax, TP.Payroll, TP.WithHolding," & _
                                                    "        TP.IsClosed, TY.Description AS TaxYearDescription " & _
                                                    " FROM BA.TaxPeriod TP " & _
                                                    " INNER JOIN BA.TaxYear TY " & _
                                                    "    ON TP.TaxYearId = TY.TaxYearId")

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        Do While dr.Read

                            Me.Add(TaxBoxAssignmentInfo.GetObject(dr))

                        Loop

                    End Using

                End Using

            End Using

            ' Relocks the list and resumes notifications; if the query throws, these two lines are
            ' skipped and the list is left unlocked with events off.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
