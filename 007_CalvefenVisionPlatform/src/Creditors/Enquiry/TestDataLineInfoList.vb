' Loads a read-only list of saved supplier transaction lines for one supplier and date range from
' the [cr].[getSupplierSavedTransactionLines] stored procedure. GetList wraps its arguments in a
' SupplierTransactionViewCriteria, and the CSLA data portal routes that criteria to
' DataPortal_Fetch, which adds one item per result row.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Enquiry

    <Serializable()> _
    Public Class TestDataLineInfoList
        Inherits CalvefenReadOnlyListBase(Of TestDataLineInfoList, TestDataLineInfo)

        Private Sub New()

        End Sub

        ''' <summary>
        ''' The criteria constructor takes start date, end date, then supplier id, which is not the
        ''' order of this method's own parameters.
        ''' </summary>
        Friend Overloads Shared Function GetList(ByVal supplierId As Integer, _
                                        ByVal startDate As DateTime, _
                                        ByVal endDate As DateTime) As TestDataLineInfoList

            Return DataPortal.Fetch(Of TestDataLineInfoList)(New SupplierTransactionViewCriteria(startDate, _
                                                                                                 endDate, _
                                                                                                 supplierId))
        End Function

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SupplierTransactionViewCriteria)

            ' The list is unlocked so Add can run, and list-changed events are switched off so
            ' loading raises none per row; both are restored once the reader has been read to the
            ' end.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getSupplierSavedTransactionLines]"

                    With cmd
                        .Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
                        .Parameters.AddWithValue("@StartDate", criteria.StartDate)
                        .Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    End With

                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader())
                        Do While dr.Read
                            ' Each row's TransactionType column is read as the enum and passed
                            ' along with the reader, which is already positioned on the current
                            ' row by dr.Read.
                            Me.Add(PurchaseTransactionLineInfo(Of TestDataLineInfo).GetObject(dr, _
                                                                                              dr.GetEnum(Of Enumerations.TransactionType)("TransactionType")))
                        Loop
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

    End Class


End Namespace
