' Holds a read-only snapshot of one service action template row: its Id, code, description and
' active flag. A list fetch calls GetObject once per reader row, which goes through the CSLA data
' portal's FetchChild to Child_Fetch, where the four fields are copied from the current record.
' Nothing sets them after that.
Option Strict On
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Core.Interfaces

Namespace Service

    <Serializable()> _
    Public NotInheritable Class ServiceActionTemplateInfo
        Inherits CalvefenReadOnlyBase(Of ServiceActionTemplateInfo)

#Region " Business Properties "

        ''' <summary>
        ''' Set only in Child_Fetch from the ServiceActionTemplateId column and exposed through the
        ''' Id override.
        ''' </summary>
        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _Active As Boolean

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return _Code
            End Get

        End Property

        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get

        End Property

        Public ReadOnly Property Active As Boolean
            Get
                Return _Active
            End Get

        End Property

#End Region

#Region " Constructor "

        Private Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Expects the reader to be on a row already, because the calling list advances it with
        ''' Read.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceActionTemplateInfo

            Return DataPortal.FetchChild(Of ServiceActionTemplateInfo)(edr)

        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                _Id = .GetInteger("ServiceActionTemplateId")
                ' Code is read from the ServiceActionTemplateNumber column; there is no column
                ' named Code.
                _Code = .GetString("ServiceActionTemplateNumber")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")

            End With

        End Sub

#End Region

    End Class

End Namespace
