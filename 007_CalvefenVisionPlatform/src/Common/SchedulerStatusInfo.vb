' Immutable scheduler status: an id, a fill brush, a display name and a menu caption, built from
' values passed in. GetObject sends them through DataPortal.FetchChild to Child_Fetch;
' SchedulerStatusInfoList supplies the fixed set.
Imports System.Drawing
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    <Serializable>
    Public NotInheritable Class SchedulerStatusInfo
        Inherits CalvefenReadOnlyBase(Of SchedulerStatusInfo)

#Region "Properties"

        Private _Id As Integer
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        ''' <summary>
        ''' Marked NonSerialized, so any copy made by serialization has Brush set to Nothing; only
        ''' the instance created in this process keeps the brush.
        ''' </summary>
        <NonSerialized>
        Dim _brush As Brush
        Public ReadOnly Property Brush As Brush
            Get
                Return _brush
            End Get
        End Property

        Private _DisplayName As String
        Public ReadOnly Property DisplayName As String
            Get
                Return Me._DisplayName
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
        ''' The brush is stored as given and shared with the caller; each call creates a new status.
        ''' </summary>
        Friend Shared Function GetObject(Id As Integer, Brush As Brush, DisplayName As String, MenuCaption As String) As SchedulerStatusInfo

            Return DataPortal.FetchChild(Of SchedulerStatusInfo)(Id, Brush, DisplayName, MenuCaption)

        End Function

        Private Sub Child_Fetch(Id As Integer, Brush As Brush, DisplayName As String, MenuCaption As String)

            _Id = Id
            _brush = Brush
            _DisplayName = DisplayName
            _MenuCaption = MenuCaption

        End Sub

#End Region

    End Class

End Namespace
