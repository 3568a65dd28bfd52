' Read-only scheduler resource taken from one reader row: an id and a caption. GetObject passes
' the reader to DataPortal.FetchChild, which runs Child_Fetch on the current row;
' SchedulerResourceInfoList drives the reader loop.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    <Serializable>
    Public NotInheritable Class SchedulerResourceInfo
        Inherits CalvefenReadOnlyBase(Of SchedulerResourceInfo)

#Region "Properties"

        Private _Id As Integer
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Caption As String
        Public ReadOnly Property Caption As String
            Get
                Return _Caption
            End Get
        End Property

#End Region

#Region "Constructors"

        Private Sub New()

            'Do not allow public access to constructors

        End Sub

#End Region

#Region "Provider Methods"

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As SchedulerResourceInfo

            Return DataPortal.FetchChild(Of SchedulerResourceInfo)(dr)

        End Function

        ''' <summary>
        ''' The reader must expose ResourceId and Caption columns; the staff query in the list
        ''' aliases its columns to these names.
        ''' </summary>
        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)

            With dr

                _Id = .GetInteger("ResourceId")
                _Caption = .GetString("Caption")

            End With

        End Sub

#End Region

    End Class

End Namespace
