' Holds one segment's report grouping for editing: the owning list's fetch builds one instance per
' reader row, exposing a read-only Id and a display Account alongside the editable ReportGrouping.
' Saving works only as an update, which sends the Id and grouping to a stored procedure; create,
' insert and delete all throw, so instances can only come from existing rows.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace RENBEVIK
<Serializable()> _
Public NotInheritable Class SegmentReportGroup
    Inherits CalvefenGeneralBusinessBase(Of SegmentReportGroup)

#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id, "Id")
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Account is a display string built from two columns during fetch and is never written back.
    ''' </summary>
    Private Shared ReadOnly _AccountProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Account, "Account")
    Public ReadOnly Property Account As String
        Get
            Return GetProperty(_AccountProperty)
        End Get
    End Property

    Private Shared ReadOnly _ReportGroupingProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ReportGrouping, "ReportGrouping")
    Public Property ReportGrouping As Integer
        Get
            Return GetProperty(_ReportGroupingProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_ReportGroupingProperty, value)
        End Set
    End Property

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' With this flag set, IEditableObject calls made by data binding do not start or undo
        ' edits on the object.
        MyBase.DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' Called by the list for each row it reads; the reader must already be positioned on that row,
    ''' and the data portal routes the call to Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As SegmentReportGroup
        Return DataPortal.FetchChild(Of SegmentReportGroup)(dr)
    End Function

#End Region

#Region " Data Access "

    Protected Overrides Sub Child_Create()
        Throw New InvalidOperationException("Unable to create records. Records can only be updated")
    End Sub

    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            LoadProperty(_IdProperty, .GetInteger("SegmentId"))
            LoadProperty(_ReportGroupingProperty, .GetInteger("ReportGroupingId"))
            ' For SegmentCode "S01" and SegmentDescription "North", Account becomes "S01 (North)".
            LoadProperty(_AccountProperty, String.Format("{0} ({1})", .GetString("SegmentCode"), .GetString("SegmentDescription")))
        End With

    End Sub

    Private Overloads Sub Child_Insert(ByVal parent As Defaults)
        Throw New InvalidOperationException("Unable to create records. Records can only be updated")
    End Sub

    ''' <summary>
    ''' This is the only save path for the object; the parent argument is passed on but not read by
    ''' DoInsertUpdate.
    ''' </summary>
    Private Overloads Sub Child_Update(ByVal parent As Defaults)
        DoInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_DeleteSelf(ByVal parent As Defaults)
        Throw New InvalidOperationException("Unable to delete records. Records can only be updated")
    End Sub

    Private Sub DoInsertUpdate(ByVal parent As Defaults)

        ' Each save opens and disposes its own Platform connection, so every changed row costs one
        ' round trip.
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[renbevik].[updateSegmentReportGrouping]"

                With cmd
                    .Parameters.AddWithValue("@SegmentId", Id)
                    .Parameters.AddWithValue("@ReportGroupingId", ReportGrouping)
                    .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                    ' Only the day is stored: a save at 15:42 sends midnight of that day.
                    .Parameters.AddWithValue("@LastModifiedOn", Date.Now.Date)
                    .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    .ExecuteNonQuery()
                End With
            End Using
        End Using

    End Sub

#End Region

End Class
End Namespace
