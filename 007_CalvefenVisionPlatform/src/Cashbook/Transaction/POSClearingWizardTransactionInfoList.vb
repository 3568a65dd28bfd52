' Loads the POS transactions the clearing wizard works on from getPOSClearingWizard, filtered by
' an end date and by user and payment type lists. It also lets the wizard drop rows that were not
' included. GetList turns rows into POSClearingWizardTransactionInfo objects, and
' RemoveNonIncludedRecords later prunes them in place.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions


Namespace Cashbook.Transaction

    <Serializable()>
    Public Class POSClearingWizardTransactionInfoList
        Inherits CalvefenBusinessListBase(Of POSClearingWizardTransactionInfoList, POSClearingWizardTransactionInfo)

#Region " Business Methods "

        Friend Sub RemoveNonIncludedRecords()

            Me.RaiseListChangedEvents = False
            Try
                ' The query is copied with ToList first, because removing items while enumerating
                ' the list itself would break the enumeration.
                Call (From o As POSClearingWizardTransactionInfo In Me Where o.Include = False).ToList.ForEach(
                    Sub(o As POSClearingWizardTransactionInfo)
                        Me.Remove(o)
                    End Sub)
                ' The base list can move removed items into DeletedList; clearing it keeps a later
                ' save from treating them as deletions.
                DeletedList.Clear()
            Finally
                ' Restored in Finally so an exception during removal does not leave list change
                ' events switched off.
                Me.RaiseListChangedEvents = True
            End Try

        End Sub

#End Region

#Region " Criteria "


#End Region

#Region " Factory Methods "

        Private Sub New()
            ' force use of factory methods
        End Sub

        Public Shared Function GetList(filterDate As Date, userId As String, paymentTypeId As String) As POSClearingWizardTransactionInfoList
            Return DataPortal.FetchChild(Of POSClearingWizardTransactionInfoList)(filterDate, userId, paymentTypeId)
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Fetch(filterDate As Date, userId As String, paymentTypeId As String)

            Me.RaiseListChangedEvents = False
            Using manager = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = manager.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cb].[getPOSClearingWizard]"
                    cmd.Parameters.AddWithValue("@EndDate", filterDate)
                    ' User and payment type ids are passed as table-valued parameters that
                    ' AddTableParameter builds from the strings.
                    cmd.Parameters.AddTableParameter("@UserId", userId)
                    cmd.Parameters.AddTableParameter("@PaymentTypeId", paymentTypeId)

                    Using edr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(POSClearingWizardTransactionInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
