Imports Csla
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

    ''' <summary>
    ''' Refer to the <see cref="ServiceModelBulletin"/> class documentation.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceModelBulletinList
        Inherits CalvefenBusinessListBase(Of ServiceModelBulletinList, ServiceModelBulletin)

#Region " Overrides "

        ''' <summary>
        ''' Creates and adds a new child element when AddNew is used in UI controls.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            ' The item is created as a child, so it is saved along with this list's parent, not on
            ' its own.
            Dim item As ServiceModelBulletin = DataPortal.CreateChild(Of ServiceModelBulletin)()
            Add(item)
            Return item
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Prevents direct creation of objects.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Factory method. Creates a new instance of <see cref="ServiceModelBulletinList"/> object.
        ''' </summary>
        ''' <returns>A reference to the created <see cref="ServiceModelBulletinList"/> object.</returns>
        Friend Shared Function NewList() As ServiceModelBulletinList
            Return DataPortal.CreateChild(Of ServiceModelBulletinList)()
        End Function

        ''' <summary>
        ''' Factory method. Creates a new instance of <see cref="ServiceModelBulletinList"/> object, loading
        ''' it with default values from DB.
        ''' </summary>
        ''' <returns>A reference to the fetched <see cref="ServiceModelBulletinList"/> object.</returns>
        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As ServiceModelBulletinList
            Return DataPortal.FetchChild(Of ServiceModelBulletinList)(edr)
        End Function

        ''' <summary>
        ''' Creates a collection of ServiceModelBulletin objects based on 
        ''' the given DataReader.
        ''' </summary>
        ''' <param name="edr">The data reader to use.</param>
        ''' <remarks>Should only be called in code within the factory method. This can be done
        ''' using the <see cref="ExtendedSafeDataReader"/> class.</remarks>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            Try
                ' List-changed events are off while rows are added, so bound controls don't
                ' refresh once per row.
                RaiseListChangedEvents = False

                ' Each item is built from the row the reader is positioned on after this Read.
                While edr.Read()
                    Add(ServiceModelBulletin.GetObject(edr))
                End While

            Finally
                ' Events are restored in Finally, so they come back even when reading a row
                ' throws.
                RaiseListChangedEvents = True
            End Try

        End Sub

#End Region

    End Class

End Namespace
