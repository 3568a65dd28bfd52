' Loads every product export row, joined with any extended properties of that product, into a list
' of ProductExportInfo items that callers can only read. DataPortal_Fetch opens a platform
' connection, runs one text query and turns each reader row into an item through
' ProductExportInfo.GetObject.
#Region " Imports "

Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Inventory

#End Region

Namespace Export

    Public Class ProductExportInfoList
        Inherits CalvefenReadOnlyListBase(Of ProductExportInfoList, ProductExportInfo)


#Region " Constructors "

        ''' <summary>
        ''' Private, so callers cannot build the list directly; it is filled by DataPortal_Fetch.
        ''' </summary>
        Private Sub New()
		End Sub

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch()

            ' The list is unlocked only so Add can fill it. Change notifications are held off so
            ' filling raises no event per row. Both are restored once the reader is done.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = Database.DefaultReportCommandTimeOut
                    ' With a left outer join, products with no extended property row still appear,
                    ' with nulls in the joined columns. There is no filter, so the whole table is
                    ' read.
                    cmd.CommandText = String.Format("SELECT * from {0} left outer join {1} on {2} = {3} ",
                                                    "[ic].[ProductExport]",
                                                    "[ic].[ProductExtendedProperty]",
                                                    "ProductId",
                                                    "ObjectId")

                    'Use the custom fieldlist processing
                    Common.Enquiry.CustomFields(Of ProductInfo).InitFields(GetType(Product).Name)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(ProductExportInfo.GetObject(dr))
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
