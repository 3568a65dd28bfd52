' Builds the clearing wizard's summary by folding included POS transactions into one entry per
' type description and general ledger account. Each new entry takes the current reference number,
' which advances after every new entry when the wizard uses incremental references. Later matching
' transactions only add their amount to the existing entry.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Commands


Namespace Cashbook.Transaction

    <Serializable()>
    Public Class POSClearingWizardInfoList
        Inherits CalvefenBusinessListBase(Of POSClearingWizardInfoList, POSClearingWizardInfo)

#Region " Business Methods "

#End Region

#Region " Criteria "

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' force use of factory methods
        End Sub

        Friend Shared Function GetList(sourceList As POSClearingWizardTransactionInfoList, _
                                      parent As POSClearingWizard) As POSClearingWizardInfoList
            Return DataPortal.FetchChild(Of POSClearingWizardInfoList)(sourceList, parent)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(sourceList As POSClearingWizardTransactionInfoList, parent As POSClearingWizard)

            Me.RaiseListChangedEvents = False
            Dim referenceNumber As String = parent.FirstReferenceNumber
            ' For example, included transactions of types A, B, A on one account give two entries,
            ' and the second A only adds its amount. With incremental references, the two entries
            ' take the first and the next reference number.
            For Each trans In From o As POSClearingWizardTransactionInfo In sourceList Where o.Include = True
                ' Local copy used inside the query's lambda in place of the loop variable.
                Dim temp = trans
                Dim entry As POSClearingWizardInfo = _
                   (From info As POSClearingWizardInfo In Me _
                    Where info.TypeDescription = temp.TypeDescription _
                    AndAlso info.GeneralLedgerAccount = temp.GeneralLedgerAccount _
                    AndAlso info.PaymentType <> Core.Enumerations.PayProcessDefaultAccountType.Unknown).FirstOrDefault

                If entry Is Nothing Then
                    Me.Add(POSClearingWizardInfo.NewObject(trans, referenceNumber, parent.GroupReference))
                    If (parent.IncrementalReference = True) Then
                        referenceNumber = CommonCommands.IncrementReferenceNumber(referenceNumber)
                    End If
                Else
                    entry.AddAmount(trans.Amount)
                End If
            Next
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
