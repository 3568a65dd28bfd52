Imports Csla
Imports Csla.Data
Imports Csla.Rules
Imports Csla.Rules.CommonRules

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Portfolios
Imports Calvefen.Vision.Platform.Portfolios.Enumerations


Namespace GeneralLedger.Enquiry

    ''' <summary>
    ''' Represents a list of Creditor Invoices List Info objects. 
    ''' </summary>
    <Serializable()> _
    Public Class CreditorLineInfoList

        Inherits CalvefenReadOnlyListBase(Of CreditorLineInfoList, CreditorLineInfo)

#Region " Authorization Rules "
#End Region

#Region " Business Methods "

#Region " Factory Methods "

        ''' <summary>
        ''' Retrieves a <see cref="CreditorLineInfoList" /> for the given project and date range.
        ''' </summary>
        ''' <param name="ProjectId">The project whose lines are retrieved.</param>
        ''' <param name="StartDate">The first date of the range.</param>
        ''' <param name="EndDate">The last date of the range.</param>
        Friend Shared Function GetList(ProjectId As Integer, StartDate As Date, EndDate As Date) As CreditorLineInfoList

            ' The criteria take StartDate, EndDate, ProjectId, an order that differs from this
            ' method's parameters.
            Return DataPortal.Fetch(Of CreditorLineInfoList)(New ProjectTransactionViewCriteria(StartDate, EndDate, ProjectId))

        End Function

        Private Sub New()

        End Sub

#End Region

#Region " Synchronous Data Access "

#Region " Server Side Data Access "

        ''' <summary>
        ''' Loads a <see cref="CreditorLineInfoList" /> object from the database, based on the given criteria.
        ''' </summary>
        ''' <param name="criteria">The criteria to use when retrieving the object.</param>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProjectTransactionViewCriteria)

            ' The list is read-only to callers; it is opened only while rows are added and closed
            ' again after the reader is done.
            Me.IsReadOnly = False
            ' Suppressing change events stops bound views from getting one notification per added
            ' row.
            Me.RaiseListChangedEvents = False

            Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[getProjectCreditorHistoryLines]"

                    With cmd.Parameters
                        ' Parameter names must match those declared by the stored procedure.
                        .AddWithValue("@ProjectId", criteria.ProjectId)
                        .AddWithValue("@StartDate", criteria.StartDate)
                        .AddWithValue("@EndDate", criteria.EndDate)
                    End With

                    ' One line object per row; a result with no rows gives an empty list.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While edr.Read

                            Me.Add(CreditorLineInfo.GetObject(edr))

                        End While

                    End Using

                End Using

            End Using

            ' Restored in this order so that the single refresh after loading sees a read-only
            ' list.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#End Region

#Region " Data Access & Factory Methods "

#Region " Child Data Access "
#End Region

#End Region

#End Region

    End Class

End Namespace
