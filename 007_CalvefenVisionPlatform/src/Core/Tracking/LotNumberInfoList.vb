' Holds LotNumberInfo children and totals the selected quantity of those marked for inclusion.
' Outside code gets instances through the shared factories, because the constructor is private.
Imports Csla

Namespace Core.Tracking

    ''' <summary>
    ''' Defines a list object for <see cref="LotNumberInfo"/>
    ''' </summary>
    <Serializable()>
    Public Class LotNumberInfoList
        Inherits CalvefenBusinessListBase(Of LotNumberInfoList, LotNumberInfo)

#Region " Authorization Rules "

#End Region

#Region " Counts "

        ''' <summary>
        ''' Sums SelectedQuantity over items whose Include is True. For example, included items of 2
        ''' and 3 plus an excluded 5 give 5. An empty list gives 0.
        ''' </summary>
        Public Function CountIncludedSerialNumbers() As Integer
            Return (From s In Me Where s.Include = True Select s.SelectedQuantity).Sum
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function NewList() As LotNumberInfoList

            Return DataPortal.CreateChild(Of LotNumberInfoList)()

        End Function

        ''' <summary>
        ''' The data portal passes newLotNumbers on to the matching Child_Fetch overload as its
        ''' criteria.
        ''' </summary>
        Public Shared Function GetList(ByVal newLotNumbers As NewLotNumbers) As LotNumberInfoList

            Return DataPortal.FetchChild(Of LotNumberInfoList)(newLotNumbers)

        End Function

#End Region ' Factory Methods

#Region " Data Access "

        Private Sub Child_Fetch(newLotNumbers As NewLotNumbers)

        End Sub

#End Region

#Region " Business Methods "
        Private Sub CheckChildQuantityRules()
            Dim includedList As List(Of LotNumberInfo) = Me.ToList
            includedList.ForEach(Sub(ByVal l As LotNumberInfo)
                                     l.CheckRules(LotNumberInfo._SelectedQuantityProperty)
                                 End Sub)

        End Sub

#End Region

    End Class

End Namespace
