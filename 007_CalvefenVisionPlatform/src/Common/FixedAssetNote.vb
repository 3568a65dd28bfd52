' Note tied to the FixedAsset type; Note supplies fetch, update and the permission checks.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common


    <Serializable()> _
    Public NotInheritable Class FixedAssetNote
        Inherits Note
#Region " Factory Methods "

        ''' <summary>
        ''' Goes through Note's shared fetch, which calls [cm].[getNote] with this id and
        ''' FixedAsset.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As FixedAssetNote

            Return DataPortal.Fetch(Of FixedAssetNote)(New SingleCriteria(Of Note, Integer)(Id))

        End Function


#End Region

#Region " Business Properties "

        ''' <summary>
        ''' Must stay in step with the FixedAsset case in CanEdit and CanAccess.
        ''' </summary>
        Public Overrides ReadOnly Property Type() As Enumerations.NoteType

            Get
                Return NoteType.FixedAsset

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
