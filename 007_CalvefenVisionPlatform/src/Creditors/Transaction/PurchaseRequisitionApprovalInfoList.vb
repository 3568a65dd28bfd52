' Loads the purchase requisitions awaiting approval for the current user as a read-only list of
' PurchaseRequisitionApprovalInfo rows. The fetch unlocks the list and stops list-changed events,
' runs the approval procedure, and builds each child from the reader row. It then locks the list
' again.
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Creditors.Transaction

    <Serializable()>
    Public NotInheritable Class PurchaseRequisitionApprovalInfoList
        Inherits CalvefenReadOnlyListBase(Of PurchaseRequisitionApprovalInfoList, PurchaseRequisitionApprovalInfo)

        Private Sub New()
            ' do not use - factory only
        End Sub

#Region " Data Access "

        Private Shadows Sub DataPortal_Fetch()

            ' The base list is read-only, so Add would fail unless it is unlocked first.
            IsReadOnly = False

            ' Events are stopped while rows are added so that bound controls do not redraw once
            ' per row.
            RaiseListChangedEvents = False

            Using dbConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlCommand = dbConnection.Connection.CreateCommand()
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[cr].[getPurchaseRequisitionsForApproval]"
                    cm.Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal().UserId)
                    cm.Parameters.AddWithValue("@SystemDate", UserDefaultManager.GetManager().CM.SystemDate)

                    ' Whether the user may add purchase orders goes to the procedure, so the rows
                    ' it returns can depend on that permission.
                    cm.Parameters.AddWithValue("@CanCreatePurchaseOrders", PurchaseOrder.CanAdd())

                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cm.ExecuteReader())

                        While dr.Read
                            Add(PurchaseRequisitionApprovalInfo.GetObject(dr))
                        End While

                    End Using
                End Using
            End Using

            ' Locked again after loading so callers cannot add or remove rows.
            IsReadOnly = True

            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
