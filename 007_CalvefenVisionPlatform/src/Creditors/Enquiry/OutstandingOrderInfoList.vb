Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Enquiry

    Public Class OutstandingOrderInfoList
        Inherits CalvefenReadOnlyListBase(Of OutstandingOrderInfoList, OutstandingOrderInfo)

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The list must be unlocked so Add works. Change events stay off while filling, so bound
        ''' views do not react to every row. An empty reader leaves an empty, locked list.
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
                Me.Add(OutstandingOrderInfo.GetObject(edr))

            End While
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
