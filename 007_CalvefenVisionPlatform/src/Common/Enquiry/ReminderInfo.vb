' Holds one reminder as read-only data: its id, description, due date and completion flag.
' ReminderInfoList creates one per row through GetObject. The data portal's child fetch then runs
' Child_Fetch, which copies the current row of the shared reader into the registered properties.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common.Enquiry

<Serializable()> _
Public Class ReminderInfo
    Inherits CalvefenReadOnlyBase(Of ReminderInfo)
#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _DueByProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DueBy)
    Public ReadOnly Property DueBy() As Date
        Get
            Return GetProperty(_DueByProperty)
        End Get
    End Property

    Private Shared ReadOnly _CompletedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Completed)
    Public ReadOnly Property Completed() As Boolean
        Get
            Return GetProperty(_CompletedProperty)
        End Get
    End Property

#End Region

#Region " Authorization Computations "

    Private Sub New()
        'require use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Reads only the reader's current row; the caller owns the reader and advances it.
    ''' </summary>
    Friend Shared Function GetObject( _
        ByVal edr As ExtendedSafeDataReader) As ReminderInfo

        Return DataPortal.FetchChild(Of ReminderInfo)(edr)

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' The source columns ReminderId, DueDate and IsComplete load into Id, DueBy and Completed;
    ''' these names must match the columns ReminderInfoList selects.
    ''' </summary>
    Private Sub Child_Fetch( _
            ByVal edr As ExtendedSafeDataReader)

        With edr
            LoadProperty(_IdProperty, .GetInteger("ReminderId"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            LoadProperty(_DueByProperty, .GetDateTime("DueDate"))
            LoadProperty(_CompletedProperty, .GetBoolean("IsComplete"))
        End With

    End Sub

#End Region

End Class
End Namespace
