' Holds the lines of a meter reading document and fills in new lines as they are added. When a
' bound grid asks for a new row, AddNewCore creates the line and appends it. It then copies values
' from the line that was last before it, according to the parent document's copy and increment
' switches. Finally it refreshes the new line's rules. GetList loads saved lines from a reader
' through the data portal, with list-changed events suppressed during the load.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Commands
Imports Csla

Namespace Service.Transaction

    ''' <summary>
    ''' Represents a list of MeterReadingLine objects
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public NotInheritable Class MeterReadingLineList
        Inherits CalvefenBusinessListBase(Of MeterReadingLineList, MeterReadingLine)

        ''' <summary>
        ''' Returns the owning MeterReading, or Nothing when the list has no parent or its parent is
        ''' another type. Each MeterReadingLine reaches its document through this property.
        ''' </summary>
        Public ReadOnly Property RootParent As MeterReading
            Get
                Return TryCast(Parent, MeterReading)
            End Get
        End Property

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As MeterReadingLine)
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Function AddNewCore() As Object
            Dim newLine = MeterReadingLine.NewObject
            ' Captured before the Add call, because afterwards LastOrDefault would return the new
            ' line itself.
            Dim previousLine = Me.LastOrDefault
            Me.Add(newLine)
            ' Runs after Add, so the new line already has a parent while its setters fire their
            ' rules.
            UpdateNewLineBatchValues(newLine, previousLine)
            ' Copied values went through setters, which may have triggered rules in the normal
            ' state. This final refresh revalidates the whole line in the OnFetch state without
            ' re-deriving its Meter.
            newLine.RunLineValidationRefreshRules()
            Return newLine
        End Function

        Private Sub UpdateNewLineBatchValues(ByVal NewLine As MeterReadingLine, ByVal previousLine As MeterReadingLine)
            ' The first line of a document, and a list without a document, keep the defaults from
            ' MeterReadingLine.Child_Create.
            If RootParent Is Nothing OrElse previousLine Is Nothing Then Return
            If RootParent.CopyPreviousLinesDescription Then
                NewLine.Description = previousLine.Description
            End If
            If RootParent.CopyPreviousLinesReference Then
                NewLine.Reference = previousLine.Reference
            End If
            If RootParent.CopyPreviousLinesDate Then
                NewLine.ReadingDate = previousLine.ReadingDate
            End If
            ' Runs after the plain reference copy, so when both switches are on, the incremented
            ' reference replaces the copied one.
            If RootParent.IncrementReference Then
                NewLine.Reference = CommonCommands.IncrementReferenceNumber(previousLine.Reference)
            End If
        End Sub

#Region " Factory Methods "

        Private Sub New()
            ' Prevent direct creation
        End Sub

        ''' <summary>
        ''' Provides a new meterReadingLineList object.
        ''' </summary>
        ''' <returns>A reference to the created <see cref="MeterReadingLineList"></see> collection.</returns>
        ''' <remarks></remarks>
        Friend Shared Function NewList() As MeterReadingLineList
            Return DataPortal.CreateChild(Of MeterReadingLineList)()
        End Function


        Friend Shared Function GetList(ByVal edr As Core.Data.ExtendedSafeDataReader) As MeterReadingLineList
            Return DataPortal.FetchChild(Of MeterReadingLineList)(edr)
        End Function

#End Region

#Region " Data Access "

#Region " Fetch "


        ''' <summary>
        ''' Reads every remaining row of the caller's reader, one line per row. The reader is not
        ''' closed here.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)

            ' Raise list changed events off
            RaiseListChangedEvents = False

            While edr.Read
                Me.Add(MeterReadingLine.GetObject(edr))
            End While

            ' Raise list changed events back on
            RaiseListChangedEvents = True
        End Sub

#End Region

#End Region

    End Class

End Namespace
