' Read-only list of TestDataHeaderInfo built from a single stored-procedure call for one supplier
' and date range. GetList wraps its arguments in a SupplierTransactionViewCriteria and passes them
' to the CSLA data portal. The data portal then runs DataPortal_Fetch, which adds one child per
' returned row.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Enquiry

    <Serializable()>
    Public Class TestDataHeaderInfoList
        Inherits CalvefenReadOnlyListBase(Of TestDataHeaderInfoList, TestDataHeaderInfo)

#Region " Constructors "
        Private Sub New()
            ' limit direct creation
        End Sub
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Takes supplierId first but builds the criteria as (startDate, endDate, supplierId),
        ''' matching that constructor's order.
        ''' </summary>
        Friend Shared Function GetList(ByVal supplierId As Int32, startDate As Date, endDate As Date) As TestDataHeaderInfoList
            Return DataPortal.Fetch(Of TestDataHeaderInfoList)(New SupplierTransactionViewCriteria(startDate, endDate, supplierId))
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SupplierTransactionViewCriteria)
            ' The list is unlocked and its change notifications are muted while rows are added.
            ' Both settings are restored after the connection and reader are closed.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    With command
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[cr].[getSupplierSavedTransactionHeader]"

                        .Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
                        .Parameters.AddWithValue("@StartDate", criteria.StartDate)
                        .Parameters.AddWithValue("@EndDate", criteria.EndDate)

                        Using edr As New ExtendedSafeDataReader(.ExecuteReader)
                            While edr.Read()
                                ' Rows are added in the order the procedure returns them. The
                                ' reader is passed positioned on the current row, so the child
                                ' loads its own columns from it.
                                Me.Add(PurchaseTransactionHeaderInfo(Of TestDataHeaderInfo).GetObject(edr, edr.GetEnum(Of Enumerations.TransactionType)("TransactionType")))
                            End While
                        End Using
                    End With

                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub
#End Region

    End Class

End Namespace
