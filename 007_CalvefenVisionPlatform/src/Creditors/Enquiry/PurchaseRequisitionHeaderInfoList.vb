' Fetches the requisition headers for one supplier within a date range through the data portal. It
' runs [cr].[getSupplierRequisitionHistoryHeader] and adds one PurchaseRequisitionHeaderInfo for
' each row. GetList is the entry point because the private constructor blocks direct creation.
' PurchaseRequisitionHistory calls GetList the first time its HeaderList is read.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Enquiry
    <Serializable()> _
   Public Class PurchaseRequisitionHeaderInfoList
        Inherits CalvefenReadOnlyListBase(Of PurchaseRequisitionHeaderInfoList, PurchaseRequisitionHeaderInfo)

#Region " Validation "

#End Region

#Region " Authorisation "

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory method.
        End Sub


        ''' <summary>
        ''' The criteria constructor takes the start date, the end date and then the supplier id,
        ''' which is a different order from this method's parameters.
        ''' </summary>
        Friend Shared Function GetList(ByVal supplierId As Integer, ByVal startDate As Date, ByVal endDate As Date) As PurchaseRequisitionHeaderInfoList
            ' purchase basis criteria object for the information we are looking for.
            Return DataPortal.Fetch(Of PurchaseRequisitionHeaderInfoList)(New SupplierTransactionViewCriteria(startDate, endDate, supplierId))
        End Function

#End Region


#Region " Data Access "

        ''' <summary>
        ''' Reached through DataPortal.Fetch with the criteria built in GetList. The list stays
        ''' unlocked and silent only for the duration of the read.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SupplierTransactionViewCriteria)

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cn As ConnectionManager(Of SqlClient.SqlConnection) = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getSupplierRequisitionHistoryHeader]"

                    cmd.Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using sdr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While sdr.Read
                            ' Each item is built with the PurchaseRequisition transaction type,
                            ' which becomes the header's TransactionType instead of a value read
                            ' from the row.
                            Me.Add(PurchaseTransactionHeaderInfo(Of PurchaseRequisitionHeaderInfo).GetObject(sdr, TransactionType.PurchaseRequisition))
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
