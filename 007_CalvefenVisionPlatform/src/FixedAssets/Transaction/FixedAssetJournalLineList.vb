' Editable child list holding the lines of a fixed-asset journal transaction. Inserting or
' removing a line marks every later clean line dirty. AddNewCore builds a new line from the last
' line in the root transaction's Lines, following that root's copy and increment flags. Fetching
' loads rows from a shared reader with list events muted, so InsertItem leaves the loaded lines
' clean.
Imports Csla
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.General


Namespace FixedAssets.Transaction

<Serializable()> _
Public NotInheritable Class FixedAssetJournalLineList
    Inherits CalvefenBusinessListBase(Of FixedAssetJournalLineList, FixedAssetJournalLine)
    Implements IFixedAssetJournalTransactionLineList


#Region " List Business Methods "

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        MyBase.RemoveItem(index)
        ' Mark all remaining lines as dirty
        For i As Integer = index To Count - 1
            If Not Me(i).IsDirty Then
                DirectCast(Me(i), ITransactionLine).MarkAsDirty()
            End If
        Next
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As FixedAssetJournalLine)
        MyBase.InsertItem(index, item)
        ' This check is skipped while events are muted, as in Child_Fetch, so freshly loaded lines
        ' keep their clean state.
        If RaiseListChangedEvents = True Then
            ' Mark all subsequent lines as dirty
            For i As Integer = index To Count - 1
                If Not Me(i).IsDirty Then
                    DirectCast(Me(i), ITransactionLine).MarkAsDirty()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Used to set date etc on the new line
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object

        Dim newLine = FixedAssetJournalLine.NewObject
        ' This is read before the Add below. An empty Lines gives Nothing, and then only the
        ' validation refresh runs on the new line.
        Dim previouseLine As FixedAssetJournalLine = TryCast(RootParent.Lines.LastOrDefault, FixedAssetJournalLine)


        Me.Add(newLine)

        Me.UpdateNewLineBatchValues(newLine, previouseLine)

        Return newLine

    End Function


    Private Sub UpdateNewLineBatchValues(ByVal NewLine As FixedAssetJournalLine, ByVal previousLine As FixedAssetJournalLine)

        If RootParent IsNot Nothing AndAlso previousLine IsNot Nothing Then

            With RootParent

                If .CopyPreviousLinesDescription Then
                    NewLine.Description = previousLine.Description
                End If


                If .CopyPreviousLinesReference Then
                    NewLine.Reference = previousLine.Reference
                End If

                If .CopyPreviousLinesDate Then
                    NewLine.TransactionDate = previousLine.TransactionDate
                End If

                ' Runs after the copy above, so it overrides any copied reference. It always
                ' increments previousLine.Reference, whether or not CopyPreviousLinesReference is
                ' set.
                If .IncrementReference Then

                    NewLine.Reference = IncrementReference(previousLine.Reference)

                End If

                ' The asset and depreciation book are copied whenever a previous line exists,
                ' regardless of any flag.
                NewLine.FixedAsset = previousLine.FixedAsset
                NewLine.DepreciationBook = previousLine.DepreciationBook

            End With
        End If


        ' This runs even when no previous line or root parent exists.
        NewLine.RunLineValidationRefreshRules()
    End Sub


    Private Shared Function IncrementReference(ByVal Reference As String) As String

        Return CommonCommands.IncrementReferenceNumber(Reference)

    End Function


#End Region

#Region " Private Methods "


    ''' <summary>
    ''' Returns True only if a removed line had already been saved. Removed lines that are still new
    ''' never reached the database.
    ''' </summary>
    Friend Function ContainsDeleted() As Boolean

        For Each child As FixedAssetJournalLine In MyBase.DeletedList
            If Not child.IsNew Then
                Return True
            End If
        Next

        Return False

    End Function


#End Region

#Region " Constructor "

    Private Sub New()
        ' Require use of factory method
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function NewList() As FixedAssetJournalLineList
        Return DataPortal.CreateChild(Of FixedAssetJournalLineList)()
    End Function

    Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As FixedAssetJournalLineList
        Return DataPortal.FetchChild(Of FixedAssetJournalLineList)(edr)
    End Function

#End Region

#Region " Data Access "

    Private Overloads Sub Child_Create()
        MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        ' Muting events makes InsertItem skip dirty-marking during the load. The Finally block
        ' restores them even if reading fails.
        RaiseListChangedEvents = False
        Try
            While edr.Read
                Me.Add(FixedAssetJournalLine.GetObject(edr))
            End While
        Finally
            RaiseListChangedEvents = True
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Returns Nothing when the parent is missing or does not implement
    ''' IFixedAssetJournalTransaction.
    ''' </summary>
    Public ReadOnly Property RootParent() As IFixedAssetJournalTransaction Implements IFixedAssetJournalTransactionLineList.RootParent
        Get
            Return TryCast(Me.Parent, IFixedAssetJournalTransaction)
        End Get
    End Property


End Class
End Namespace
