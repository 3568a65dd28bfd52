' Loads every account export row from the platform database into a read-only list, each row
' becoming one item. Fetching opens the list and mutes change events, runs a single join query,
' adds an item per reader row, then locks the list and restores events. The private constructor
' leaves creation to the data portal, which calls the fetch.
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core


Namespace Export

    <Serializable()> _
    Public Class AccountExportInfoList : Inherits CalvefenReadOnlyListBase(Of AccountExportInfoList, AccountExportInfo)

#Region " Authorization Rules "

        Private Sub New()
            'Require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Load all the items in the list
        ''' </summary>
        Private Sub DataPortal_Fetch()

            ' The list is opened for writing and change notifications are muted so that each Add
            ' succeeds without raising an event per row; both settings are restored once loading
            ' ends.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using con = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = con.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = Core.Data.Database.DefaultReportCommandTimeOut
                    ' The left outer join keeps accounts that have no extended property row,
                    ' matching AccountId to ObjectId, so such accounts come back with null
                    ' property columns.
                    cmd.CommandText = String.Format("SELECT * from {0} left outer join {1} on {2} = {3} ", "[gl].[AccountExport]", "[gl].[AccountExtendedProperty]", "AccountId", "ObjectId")

                    ' Following statement required to force report builder to initialise Custom Fields.
                    CustomFields(Of GeneralLedger.AccountInfo).InitFields(GetType(GeneralLedger.Account).Name)

                    ' Items are added in the order the reader returns rows.
                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(AccountExportInfo.GetObject(dr))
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
