Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Admin
''' <summary>
''' Holds EmailTemplate children as a CSLA child list that code in the same assembly gets through
''' GetList. The data portal creates the list and runs Child_Fetch. The insert and remove overrides
''' check the ReadOnly flag before changing the list.
''' </summary>
<Serializable()> Public Class EmailTemplateList
    Inherits CalvefenBusinessListBase(Of EmailTemplateList, EmailTemplate)

#Region " Business Methods "

    ''' <summary>
    ''' This starts True and nothing in this class changes it, so every insert or remove through the
    ''' list throws NotSupportedException.
    ''' </summary>
    Private [ReadOnly] As Boolean = True

    ''' <summary>
    ''' Collection-based Add also routes through InsertItem, so this check covers appends as well as
    ''' positional inserts.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As EmailTemplate)

        If [ReadOnly] Then
            Throw New NotSupportedException("Unable to add records to this list")
        End If

        MyBase.InsertItem(index, item)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)

        If [ReadOnly] Then
            Throw New NotSupportedException("Unable to remove records to this list")
        End If

        MyBase.RemoveItem(index)
    End Sub

#End Region


#Region " Constructors "

    ''' <summary>
    ''' The constructor is private so that instances come only from the data portal, which CSLA
    ''' creates by reflection.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function GetList() As EmailTemplateList
        ' FetchChild runs Child_Fetch on the new instance locally, without a separate server round
        ' trip.
        Return DataPortal.FetchChild(Of EmailTemplateList)()
    End Function

#End Region

#Region " Data Access "
    Private Sub Child_Fetch()


    End Sub

#End Region


End Class
End Namespace
