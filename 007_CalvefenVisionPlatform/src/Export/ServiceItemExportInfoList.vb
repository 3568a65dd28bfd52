' Loads every row of the service item export view, joined with the service item extended
' properties, into a read-only list with one ServiceItemExportInfo per row. The data portal calls
' the private DataPortal_Fetch, which unlocks the list, streams rows through an
' ExtendedSafeDataReader and locks the list again.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Security

Namespace Export
    <Serializable()> _
    Public Class ServiceItemExportInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceItemExportInfoList, ServiceItemExportInfo)

#Region " Constructors "

        Private Sub New()

        End Sub

#End Region

#Region " Data Access "


        Private Sub DataPortal_Fetch()

            IsReadOnly = False
            RaiseListChangedEvents = False
            ' Get the connection manager from the current thread
            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                ' creates a command and assigns the current connection
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = System.Data.CommandType.Text
                    cmd.CommandTimeout = Database.DefaultReportCommandTimeOut
                    ' The LEFT OUTER JOIN keeps service items that have no extended property row,
                    ' and those rows come back with null extended columns. SELECT * returns the
                    ' columns of both sources, so each row carries export and extended fields
                    ' together.
                    cmd.CommandText = String.Format("SELECT * 
                                FROM {0} SIE
                                LEFT OUTER JOIN {1} EP
                                  ON SIE.{2} = EP.{3}",
                                                          "[sv].[ServiceItemExport]",
                                                          "[sv].[ServiceItemExtendedProperty]",
                                                          "ServiceItemId",
                                                          "ObjectId")
                    ' This runs before the reader is opened, so custom field setup for ServiceItem
                    ' is finished before any row reaches ServiceItemExportInfo.GetObject.
                    CustomFields(Of ServiceItemInfo).InitFields(GetType(ServiceItem).Name())
                    Using safeDR As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While safeDR.Read
                            Me.Add(Export.ServiceItemExportInfo.GetObject(safeDR))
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
