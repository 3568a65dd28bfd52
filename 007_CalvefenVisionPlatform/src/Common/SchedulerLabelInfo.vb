' Immutable scheduler label: an id, a colour, a display name and a menu caption. It is built from
' values passed in, not from a reader. GetObject passes them to DataPortal.FetchChild, which runs
' Child_Fetch to store them; SchedulerLabelInfoList supplies the fixed set.
Imports System.Drawing
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    <Serializable>
    Public NotInheritable Class SchedulerLabelInfo
        Inherits CalvefenReadOnlyBase(Of SchedulerLabelInfo)

#Region "Properties"

        Private _Id As Integer
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Colour As Color
        Public ReadOnly Property Colour As Color
            Get
                Return _Colour
            End Get
        End Property

        Private _DisplayName As String
        Public ReadOnly Property DisplayName As String
            Get
                Return _DisplayName
            End Get
        End Property

        Private _MenuCaption As String
        Public ReadOnly Property MenuCaption As String
            Get
                Return _MenuCaption
            End Get
        End Property

#End Region

#Region "Constructors"

        Private Sub New()

            'Do not allow public access to constructors

        End Sub

#End Region

#Region "Provider Methods"

        ''' <summary>
        ''' Friend, so only code in this assembly can create labels; each call creates a new
        ''' instance.
        ''' </summary>
        Friend Shared Function GetObject(Id As Integer, Colour As Color, DisplayName As String, MenuCaption As String) As SchedulerLabelInfo

            Return DataPortal.FetchChild(Of SchedulerLabelInfo)(Id, Colour, DisplayName, MenuCaption)

        End Function

        ''' <summary>
        ''' Copies the four arguments unchanged; there is no validation, so callers choose unique
        ''' ids.
        ''' </summary>
        Private Sub Child_Fetch(Id As Integer, Colour As Color, DisplayName As String, MenuCaption As String)

            _Id = Id
            _Colour = Colour
            _DisplayName = DisplayName
            _MenuCaption = MenuCaption

        End Sub

#End Region

    End Class

End Namespace
