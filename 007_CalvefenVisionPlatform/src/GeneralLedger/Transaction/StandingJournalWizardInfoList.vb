Option Explicit On
Option Strict On

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions

Namespace GeneralLedger.Transaction

''' <summary>
''' Loads the standing journal wizard rows for one transaction date and a set of schedules as a CSLA
''' child list. GetList hands its arguments to the data portal, which calls Child_Fetch, and that
''' runs a stored procedure on the platform connection and adds one item per result row.
''' </summary>
<Serializable()>
Public Class StandingJournalWizardInfoList
    Inherits CalvefenBusinessListBase(Of StandingJournalWizardInfoList, StandingJournalWizardInfo)

#Region " Factory Methods "


    ''' <summary>
    ''' Kept private so instances come only through GetList and the data portal.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Shared Function GetList(ByVal transactionDate As Date, ByVal schedules As String) As StandingJournalWizardInfoList

        ' FetchChild passes both arguments unchanged to Child_Fetch, which fills the new list.
        Return DataPortal.FetchChild(Of StandingJournalWizardInfoList)(transactionDate, schedules)

    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal transactionDate As Date, ByVal schedules As String)

        ' Stops a ListChanged event firing for each row added during the load. It is switched back
        ' on once the reader is finished.
        Me.RaiseListChangedEvents = False

        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

            Using cmd = cm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[gl].[getStandingJournalWizard]"
                    .Parameters.AddWithValue("@TransactionDate", transactionDate)
                    ' The schedules string is sent as a table-valued parameter through the
                    ' AddTableParameter extension.
                    .Parameters.AddTableParameter("@ScheduleId", schedules)

                    Using edr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
                        While edr.Read
                            ' Each reader row is turned into one item, so the list keeps the
                            ' procedure's row order.
                            Me.Add(StandingJournalWizardInfo.GetObject(edr))
                        End While
                    End Using

                End With
            End Using

        End Using

        Me.RaiseListChangedEvents = True

    End Sub

#End Region

End Class

End Namespace
