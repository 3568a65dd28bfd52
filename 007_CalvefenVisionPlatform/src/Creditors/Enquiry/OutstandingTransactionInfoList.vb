Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Enquiry

    <Serializable()>
    Public Class OutstandingTransactionInfoList
        Inherits CalvefenReadOnlyListBase(Of OutstandingTransactionInfoList, OutstandingTransactionInfo)

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The list is unlocked only while rows are added, and events are muted so binding sees one
        ''' finished list. No rows leaves it empty and read-only.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)
            ' Value indicating whether we are raising 
            ' any list changed events.
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' Fetch data
            While edr.Read

                ' Craete an instance of child object list 
                ' and add it to the collection item
                Me.Add(OutstandingTransactionInfo.GetObject(edr))

            End While
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
