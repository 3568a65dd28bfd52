' Wraps a single BodyFieldDataInfo in a read-only list so that code expecting a list can bind to
' one record. The purchase and sales overloads take the party name, number, reference and date
' from the transaction and pass them on with the current time. Every non-empty overload builds the
' item on the calling side with BodyFieldDataInfo.GetObject and hands it to the data portal inside
' a Singlecriteria. The criteria fetch then makes that item the list's only element, while
' GetEmptyList goes through the parameterless fetch and adds nothing.
Imports Csla
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Debtors.Transaction
Imports Calvefen.Vision.Platform.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Admin


<Serializable()> _
Public Class BodyFieldDataInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of BodyFieldDataInfoList, BodyFieldDataInfo)


#Region " Business Methods "

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The supplier name needs its own SupplierDetailInfo fetch, because the purchase transaction
    ''' exposes only a supplier reference, while the sales overload reads the name straight from
    ''' CustomerDetails.
    ''' </summary>
    Public Shared Shadows Function GetSingleList(ByVal transaction As IPurchaseTransaction) As BodyFieldDataInfoList
        Return GetSingleList(SupplierDetailInfo.GetObject(transaction.Supplier).Name, _
                             transaction.TransactionNumber, _
                             transaction.Reference, _
                             transaction.TransactionDate, _
                             Now)
    End Function

    Public Shared Shadows Function GetSingleList(ByVal transaction As ISalesTransaction) As BodyFieldDataInfoList
        Return GetSingleList(transaction.CustomerDetails.Name, _
                             transaction.TransactionNumber, _
                             transaction.Reference, _
                             transaction.TransactionDate, _
                             Now)
    End Function

    Public Shared Shadows Function GetSingleList(ByVal source As Core.Transaction.ITransactionDocument) As BodyFieldDataInfoList
        ' The item is fetched here, before the portal call, so the criteria only carries an
        ' already-built object into DataPortal_Fetch.
        Return DataPortal.Fetch(Of BodyFieldDataInfoList)(New Singlecriteria(Of BodyFieldDataInfoList, BodyFieldDataInfo)(BodyFieldDataInfo.GetObject(source)))
    End Function

    Public Shared Shadows Function GetSingleList(ByVal TransactionType As Integer?, ByVal TransactionId As Integer) As BodyFieldDataInfoList
        Return DataPortal.Fetch(Of BodyFieldDataInfoList)(New Singlecriteria(Of BodyFieldDataInfoList, BodyFieldDataInfo)(BodyFieldDataInfo.GetObject(TransactionType, TransactionId)))
    End Function

    Public Shared Shadows Function GetSingleList(ByVal Entity As String, ByVal TransactionNumber As String, ByVal Reference As String, ByVal TransactionDate As Date, ByVal CurrentDate As Date) As BodyFieldDataInfoList
        Return DataPortal.Fetch(Of BodyFieldDataInfoList)(New Singlecriteria(Of BodyFieldDataInfoList, BodyFieldDataInfo)(BodyFieldDataInfo.GetObject(Entity, TransactionNumber, Reference, TransactionDate, CurrentDate)))
    End Function

    Public Shared Shadows Function GetEmptyList() As BodyFieldDataInfoList
        Return DataPortal.Fetch(Of BodyFieldDataInfoList)()
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Leaves the list with zero items, which is all GetEmptyList returns.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch()

        ' Load an empty list to assist in data binding operations.

    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Singlecriteria(Of BodyFieldDataInfoList, BodyFieldDataInfo))
        ' The list is unlocked only for the single Add, with change notifications off so bound
        ' controls see no add event, and is locked again so callers cannot alter it.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Me.Add(criteria.Value)
        Me.RaiseListChangedEvents = True
        Me.IsReadOnly = True
    End Sub

#End Region

End Class

End Namespace
