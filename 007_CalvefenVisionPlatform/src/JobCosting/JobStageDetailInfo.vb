' Holds a read-only view of a stage attached to a job, built from one row of the stage and
' job-stage join that JobStageDetailInfoList runs. The stage columns supply code, description and
' active state, and the job-stage row supplies Blocked.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace JobCosting
<Serializable()>
Public NotInheritable Class JobStageDetailInfo
    Inherits Core.CalvefenReadOnlyBase(Of JobStageDetailInfo)

#Region " Properties "

    ''' <summary>
    ''' Id holds the row's StageId, not the job-stage record id.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public ReadOnly Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
    End Property

    Private Shared ReadOnly _BlockedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Blocked)
    Public ReadOnly Property Blocked() As Boolean
        Get
            Return GetProperty(_BlockedProperty)
        End Get
    End Property

#End Region

#Region " Creation "

    Private Sub New()
        ' required by MobileFormatter
    End Sub


#End Region

#Region " Data Access "
    ''' <summary>
    ''' The reader is already positioned on a row by JobStageDetailInfoList.Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As JobStageDetailInfo
        Return DataPortal.FetchChild(Of JobStageDetailInfo)(dr)
    End Function

    ''' <summary>
    ''' Both joined tables have a StageId column, and the join makes them equal, so either column
    ''' gives the same Id.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr

            LoadProperty(_IdProperty, .GetInteger("StageId"))
            LoadProperty(_CodeProperty, .GetString("Code"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
            ' Blocked comes from the job-stage side of the join.
            LoadProperty(_BlockedProperty, .GetBoolean("Blocked"))

        End With

    End Sub

#End Region

End Class
End Namespace
