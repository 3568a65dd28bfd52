Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Namespace JobCosting.Enquiry

    <Serializable()> _
    Public Class OutstandingTransactionInfoList
        Inherits CalvefenReadOnlyListBase(Of OutstandingTransactionInfoList, OutstandingTransactionInfo)

#Region " Factory Methods "

        Private Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region " Data Access "
        ''' <summary>
        ''' Loads the collection from the provided data reader.
        ''' </summary>
        ''' <param name="edr">The data reader to load from.</param>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' The list is unlocked and its change events are silenced only while rows are added.
            ' An empty reader leaves an empty list.
            IsReadOnly = False
            RaiseListChangedEvents = False
            While edr.Read
                Me.Add(OutstandingTransactionInfo.GetObject(edr))
            End While
            ' Relocked so callers cannot modify the loaded list.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
