' Fills a read-only list of CustomerExportInfo items, one for each row from the customer export
' source joined to customer extended properties. Data access goes through a report-length command
' timeout and an ExtendedSafeDataReader.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common.Enquiry
Namespace Export

    Public Class CustomerExportInfoList
        Inherits CalvefenReadOnlyListBase(Of CustomerExportInfoList, CustomerExportInfo)

#Region "Constructor"
        Private Sub New()
            MyBase.New()
        End Sub
#End Region

#Region "Data Access"

        ''' <summary>
        ''' The list is unlocked and change notifications are switched off while rows are added.
        ''' Both are restored at the end.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = Database.DefaultReportCommandTimeOut
                    ' The left outer join keeps customers that have no extended property row. Each
                    ' matching ObjectId row yields its own result row and so its own list entry.
                    cmd.CommandText = String.Format("SELECT * from {0} left outer join {1} on {2} = {3} ", "[dr].[CustomerExport]", "[dr].[CustomerExtendedProperty]", "CustomerId", "ObjectId")
                    ' Custom field definitions for Customer are set up before the reader opens and
                    ' each row is mapped.
                    CustomFields(Of CustomerInfo).InitFields(GetType(Customer).Name) 'setup custom fields
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While (dr.Read())
                            Me.Add(CustomerExportInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' These two lines are skipped if the query throws, so they run only after a successful
            ' fill.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
