' Loads aged balance lines from a data reader, then appends a total of every line with Id 4 or
' less. When a line with Id 6 has a nonzero amount, it also appends a remaining credit line.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Extensions
Imports CSLA

Namespace Debtors.Enquiry

    <Serializable()> _
    Public Class AgedBalanceInfoList
        Inherits CalvefenReadOnlyListBase(Of AgedBalanceInfoList, AgedBalanceInfo)

#Region "Constructors"

        Private Sub New()

            ' To be called from Object Factory methods

        End Sub

#End Region

#Region "Child Data Access"

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            ' Unlocked only while loading and restored at the end, so callers receive a read-only
            ' list.
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' Populate the collection
            While edr.Read

                Add(AgedBalanceInfo.GetObject(edr))

            End While

            Add(AgedBalanceInfo.NewTotalBalanceLine((From obj In Me Where obj.Id <= 4 Select obj.Amount).Sum))

            If (From obj In Me Where obj.Id = 6 And obj.Amount <> 0).Any Then
                ' For example, an Id 6 amount of 1000 and a total of 175 give 825. Id 5 matches
                ' the total line just added unless the reader also returned an Id 5 row.
                Add(AgedBalanceInfo.NewRemainingCreditLine((From obj In Me Where obj.Id = 6).FirstOrDefault.Amount - (From obj In Me Where obj.Id = 5).FirstOrDefault.Amount))
            End If

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
