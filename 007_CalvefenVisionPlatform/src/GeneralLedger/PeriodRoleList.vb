Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger
''' <summary>
''' The roles of one period and whether each may post to it.
''' </summary>
<Serializable()>
Public Class PeriodRoleList
    Inherits CalvefenBusinessListBase(Of PeriodRoleList, PeriodRole)

    ''' <summary>
    ''' The role rows of all periods come in one result set, grouped by period. A row read past the
    ''' end of one period's group belongs to the next period and is carried to its call.
    ''' </summary>
    <ThreadStatic()> Private Shared _carriedRole As PeriodRole
    <ThreadStatic()> Private Shared _carriedPeriodId As Integer
    <ThreadStatic()> Private Shared _carriedReader As ExtendedSafeDataReader

    Public ReadOnly Property EverythingSelected() As Boolean
        Get
            Return Me.All(Function(r) r.Allowed)
        End Get
    End Property

    Public ReadOnly Property NothingSelected() As Boolean
        Get
            Return Not Me.Any(Function(r) r.Allowed)
        End Get
    End Property

    Public Sub SetAll()
        For Each role In Me
            role.Allowed = True
        Next
    End Sub

    Public Sub SetNone()
        For Each role In Me
            role.Allowed = False
        Next
    End Sub

    Private Sub New()
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' A copy of the source roles, each as a new row.
    ''' </summary>
    Friend Shared Function GetList(source As PeriodRoleList) As PeriodRoleList
        Dim list = DataPortal.CreateChild(Of PeriodRoleList)()
        For Each role In source
            list.Add(PeriodRole.NewObject(role))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Reads the role rows of the period from a reader already on the role result set.
    ''' </summary>
    Friend Shared Function GetList(periodId As Integer, dr As ExtendedSafeDataReader) As PeriodRoleList
        Return DataPortal.FetchChild(Of PeriodRoleList)(periodId, dr)
    End Function

    Private Sub Child_Fetch(periodId As Integer, dr As ExtendedSafeDataReader)
        RaiseListChangedEvents = False
        If _carriedReader IsNot dr Then _carriedRole = Nothing
        If _carriedRole IsNot Nothing AndAlso _carriedPeriodId = periodId Then
            Add(_carriedRole)
            _carriedRole = Nothing
        End If
        If _carriedRole Is Nothing Then
            Do While dr.Read
                Dim rowPeriodId = dr.GetInteger("PeriodId")
                Dim role = PeriodRole.GetObject(dr)
                If rowPeriodId <> periodId Then
                    _carriedRole = role
                    _carriedPeriodId = rowPeriodId
                    _carriedReader = dr
                    Exit Do
                End If
                Add(role)
            Loop
        End If
        RaiseListChangedEvents = True
    End Sub

End Class
End Namespace
