' Loads every fixed asset export row, each joined with its extended property row, into a read-only
' list for export. The data portal calls DataPortal_Fetch, which opens a platform connection and
' runs one query. Each reader row becomes an item through FixedAssetExportInfo.GetObject, and then
' the list is locked again.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Csla.Data
Imports Csla.Rules
Imports Csla.Rules.CommonRules
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace Export

    <Serializable()>
    Public Class FixedAssetExportInfoList
        Inherits CalvefenReadOnlyListBase(Of FixedAssetExportInfoList, FixedAssetExportInfo)


#Region " Object Factory "

        ''' <summary>
        ''' Private so that the list is built through the data portal and not created directly.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch()


            ' Unlocks the list and turns off change notifications, so the Add calls below can fill
            ' it without raising an event for every row.
            Me.IsReadOnly = False : Me.RaiseListChangedEvents = False

            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = Database.DefaultReportCommandTimeOut

                    ' The left outer join keeps assets that have no matching extended property
                    ' row, and their joined columns come back null. SELECT * returns the columns
                    ' of both tables.
                    cmd.CommandText = String.Format("SELECT * " & vbCrLf & _
                                                    StrDup(15, vbTab) & "FROM {0}" & vbCrLf & _
                                                    StrDup(14, vbTab) & "  LEFT OUTER JOIN {1}" & vbCrLf & _
                                                    StrDup(15, vbTab) & "ON {2} = {3}", _
                                                                          "[fa].[FixedAssetExport]", _
                                                                          "[fa].[FixedAssetExtendedProperty]", _
                                                                          "FixedAssetId", "ObjectId")

                    Common.Enquiry.CustomFields(Of FixedAssets.FixedAssetInfo).InitFields((GetType(FixedAssets.FixedAsset)).Name)

                    Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        Do While sdr.Read
                            Add(FixedAssetExportInfo.GetObject(sdr))
                        Loop

                    End Using

                End Using

            End Using

            Me.IsReadOnly = True : Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
