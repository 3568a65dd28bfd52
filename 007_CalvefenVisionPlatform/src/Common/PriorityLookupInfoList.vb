' Loads [cm].[Priority] rows into a read-only list of PriorityLookupInfo children for lookup use.
' It reads either the whole table or only the rows modified since a given date. Each row becomes a
' child through PriorityLookupInfo.GetObject. For case-file-active rows that call runs its own
' category query, so fetch cost grows with the number of such rows.
Imports System
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Linq

Namespace Common

    <Serializable()> _
    Public NotInheritable Class PriorityLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of PriorityLookupInfoList, PriorityLookupInfo)

#Region " Constructor "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            ' A null date selects the full table.
            DataPortal_Fetch(New Csla.SingleCriteria(Of PriorityLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As Csla.SingleCriteria(Of PriorityLookupInfoList, Date?))

            ' Unlocks the list and silences ListChanged while adding, then restores both after the
            ' readers close.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using context = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)

                Using command = context.Connection.CreateCommand()

                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0}",
                                                        "[cm].[Priority]")

                    ' With a date, the WHERE clause keeps only rows whose LastModifiedOn is on or
                    ' after it; the date travels as a parameter.
                    If criteria.Value.HasValue = True Then

                        command.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate",
                                                             "LastModifiedOn")
                        command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    End If

                    Using ExtendedSafeDataReader As New ExtendedSafeDataReader(command.ExecuteReader)

                        While ExtendedSafeDataReader.Read
                            ' The child reads only the current row; this loop owns advancing the
                            ' reader.
                            Me.Add(PriorityLookupInfo.GetObject(ExtendedSafeDataReader))
                        End While

                    End Using

                End Using

            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
