' Loads every saved transaction line for one customer between two dates by calling a stored
' procedure. Each reader row becomes a SalesSavedTransactionLineInfo. GetList sends the criteria
' through the data portal to DataPortal_Fetch, which fills the list and then locks it.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient


Namespace Debtors.Enquiry
    ''' <summary>
    ''' Represents a list of sales saved transaction lines
    ''' </summary>
    <Serializable()> _
    Public Class SalesSavedTransactionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of SalesSavedTransactionLineInfoList, SalesSavedTransactionLineInfo)

#Region " Business Methods "

#Region " Methods "

#End Region
#End Region

#Region " Data Access "

        Private Sub New()

        End Sub

        Friend Shared Function GetList(ByVal CustomerId As Integer, startDate As Date, endDate As Date) As SalesSavedTransactionLineInfoList
            ' The criteria constructor takes the dates before the customer id, so the argument
            ' order differs from this method's.
            Return DataPortal.Fetch(Of SalesSavedTransactionLineInfoList)(New CustomerTransactionViewCriteria(startDate, endDate, CustomerId))
        End Function
        ''' <summary>
        ''' Retrieve the complete list of transaciton view list
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As CustomerTransactionViewCriteria)
            ' The list is unlocked and change events are muted while rows are added, because Add
            ' on a read-only CSLA list is refused; both settings are restored after the reader is
            ' exhausted.
            IsReadOnly = False
            RaiseListChangedEvents = False
            ' The Using blocks dispose the reader, command and connection in reverse order once
            ' reading ends.
            Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getCustomerSavedTransactionLines]"
                    With cmd.Parameters
                        .AddWithValue("@CustomerId", criteria.CustomerId)
                        .AddWithValue("@StartDate", criteria.StartDate)
                        .AddWithValue("@EndDate", criteria.EndDate)
                    End With
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' One child is added per returned row, in the procedure's order, so no
                        ' rows gives an empty list.
                        While edr.Read()
                            Me.Add(SalesSavedTransactionLineInfo.GetObject(edr))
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
