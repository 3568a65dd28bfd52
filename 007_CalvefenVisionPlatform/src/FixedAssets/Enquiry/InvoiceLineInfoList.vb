' Loads the purchase invoice lines and purchase credit lines linked to one fixed asset within a
' date range into a read-only list. GetList packages the dates and asset id as criteria and asks
' the data portal to fetch, which runs DataPortal_Fetch. That calls a stored procedure returning
' two result sets, invoice lines then credit lines, and builds each item through
' InvoiceLineInfo.GetObject with the matching transaction type.
Imports System.Data.SqlClient
Imports Csla

Namespace FixedAssets.Enquiry

    <Serializable()> _
    Public Class InvoiceLineInfoList
        Inherits CalvefenReadOnlyListBase(Of InvoiceLineInfoList, InvoiceLineInfo)

#Region " Factory Methods "

        Private Sub New()
            ' force use of factory methods
        End Sub

        Friend Shared Function GetList(ByVal startDate As Date, ByVal endDate As Date, ByVal fixedAssetId As Integer) As InvoiceLineInfoList

            Dim criteria = New FixedAssetTransactionViewCriteria(startDate, endDate, fixedAssetId)
            Return DataPortal.Fetch(Of InvoiceLineInfoList)(criteria)

        End Function

        ''' <summary>
        ''' The list is unlocked and change notifications muted while items are added, then both are
        ''' restored at the end, so a caller gets a locked list without per-item change events.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As FixedAssetTransactionViewCriteria)

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False


            Using cm = Platform.Core.Data.ConnectionManager.GetCompanyManager(Platform.Core.Data.ConnectionManager.ConnectionType.Platform)


                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[getFixedAssetInvoiceLines]"

                    cmd.Parameters.AddWithValue("@FixedAssetId", criteria.FixedAssetId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using edr As Core.Data.ExtendedSafeDataReader = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader())
                        While edr.Read()
                            Me.Add(InvoiceLineInfo.GetObject(edr, Core.Enumerations.TransactionType.PurchaseInvoice))
                        End While

                        ' Advances to the second result set. The credit loop below depends on the
                        ' procedure returning invoices first and credits second, because the type
                        ' passed to GetObject is chosen by position, not by any column.
                        edr.NextResult()

                        While edr.Read()
                            Me.Add(InvoiceLineInfo.GetObject(edr, Core.Enumerations.TransactionType.PurchaseCredit))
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
