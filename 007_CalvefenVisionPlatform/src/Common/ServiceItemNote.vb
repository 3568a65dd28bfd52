' Note for the ServiceItem type, adding a typed fetch and the type override to Note.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common


    <Serializable()> _
    Public NotInheritable Class ServiceItemNote
        Inherits Note
#Region " Factory Methods "

        ''' <summary>
        ''' Fetches the ServiceItem note stored against this id, throwing DoesNotExistException if
        ''' there is none.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As ServiceItemNote

            Return DataPortal.Fetch(Of ServiceItemNote)(New SingleCriteria(Of Note, Integer)(Id))

        End Function


#End Region

#Region " Business Properties "

        Public Overrides ReadOnly Property Type() As Enumerations.NoteType

            Get
                Return NoteType.ServiceItem

            End Get
        End Property


#End Region

#Region " Constructors "


        Public Sub New()

            ' Use Factory Methods

        End Sub


#End Region

    End Class

End Namespace
