' Loads every row of [ic].[ProductAlternateExport] into a read-only list, sorted by product code
' and then by alternate product code. DataPortal_Fetch opens a platform connection, runs one query
' and adds one ProductAlternateExportInfo per row.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Csla.Data
Imports Csla.Rules
Imports Csla.Rules.CommonRules
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Namespace Export

    <Serializable()> _
    Public Class ProductAlternateExportInfoList : Inherits CalvefenReadOnlyListBase(Of ProductAlternateExportInfoList, ProductAlternateExportInfo)


#Region "Constructor "

        Private Sub New()
        End Sub

#End Region

#Region "Data Access"

        Private Sub DataPortal_Fetch()


            ' Notifications stay off while rows are added, and the list is locked again only after
            ' the reader is finished.
            Me.IsReadOnly = False : Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)


                Using command As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    command.CommandType = CommandType.Text
                    command.CommandTimeout = Database.DefaultReportCommandTimeOut

                    ' ASC binds only to the second key, but the first key also sorts ascending by
                    ' default. For example, rows (B,X), (A,Z), (A,Y) come back as (A,Y), (A,Z),
                    ' (B,X).
                    command.CommandText = String.Format("SELECT * from {0} " & vbNewLine & _
                              "                              ORDER BY {1} , {2} ASC ", _
                                        "[ic].[ProductAlternateExport]", _
                                        "ProductCode", "AlternateProductCode")


                    Using sdr As New ExtendedSafeDataReader(command.ExecuteReader)

                        Do While sdr.Read
                            Add(ProductAlternateExportInfo.GetObject(sdr))
                        Loop

                    End Using

                End Using

            End Using

            Me.IsReadOnly = True : Me.RaiseListChangedEvents = True

        End Sub

#End Region


    End Class

End Namespace
