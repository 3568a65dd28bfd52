' The editable collection of all ledger periods, loaded in one call together with their roles. It
' offers bulk edits that copy one period's roles, or its end-of-month day pattern, across the
' neighbouring periods. When any child's end date changes, it revalidates every period, because
' each period's date rules depend on its siblings. Saving runs in a transaction and, when any
' period's dates changed, asks the database to refresh account movements for the earliest affected
' year.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace GeneralLedger
<Serializable()>
Public Class PeriodList
    Inherits CalvefenBusinessListBase(Of PeriodList, Period)

    ''' <summary>
    ''' Appends NumberOfPeriods new periods, each starting with Year -1. A value of zero or less
    ''' adds nothing.
    ''' </summary>
    Public Sub CreateNewYear(ByVal NumberOfPeriods As Integer)
        For i = 1 To NumberOfPeriods
            Me.Add(Period.NewObject)
        Next
    End Sub

    ''' <summary>
    ''' Copies the roles of the period at startIndex onto the periods after it (Ascending) or before
    ''' it (Descending), either just the next one or all the way to the end of the list. With 5
    ''' periods and startIndex 2, single and ascending touches only index 3, while all and
    ''' descending touches index 1 and then index 0. Starting from the last period in ascending
    ''' order gives an endIndex equal to startIndex, so nothing is copied.
    ''' </summary>
    Public Sub ApplyPermission(ByVal startIndex As Integer, ByVal SinglePeriodOnly As Boolean, ByVal Direction As ComponentModel.ListSortDirection)
        Dim myRaiseListChangedEvents As Boolean = RaiseListChangedEvents
        ' List change events are muted while roles are replaced, and the Finally block restores
        ' the previous setting even if a copy throws.
        RaiseListChangedEvents = False

        Try
            Dim endIndex As Integer = 0
            Dim increment As Integer = 1
            If (Direction = ComponentModel.ListSortDirection.Descending) Then
                increment = -1
            End If

            If (SinglePeriodOnly) Then
                If (Direction = ComponentModel.ListSortDirection.Ascending) Then
                    endIndex = Math.Min(startIndex + 1, Me.Count - 1)
                Else
                    endIndex = Math.Max(startIndex - 1, 0)
                End If
            Else
                If (Direction = ComponentModel.ListSortDirection.Ascending) Then
                    endIndex = Me.Count - 1
                Else
                    endIndex = 0
                End If
            End If

            Dim sourcePeriod As Period = Me(startIndex)
            For i As Integer = startIndex + increment To endIndex Step increment
                With Me(i)
                    .Roles.Clear()
                    ' Each target gets a new list built from the source period's roles instead of
                    ' a reference to the source's own list.
                    .Roles = PeriodRoleList.GetList(sourcePeriod.Roles)
                End With
            Next
        Finally
            RaiseListChangedEvents = myRaiseListChangedEvents
        End Try

    End Sub

    ''' <summary>
    ''' Brings the end dates after or before startIndex into line with the start period's day, while
    ''' keeping each period's own year and month. If the start period ends on its month's last day,
    ''' every target also ends on its last day, so a 31-day month ends on the 31st. Otherwise the
    ''' start's day is used, clipped to the month length, so day 30 becomes 28 in a 28-day month.
    ''' Each assignment triggers OnChildChanged and a full revalidation.
    ''' </summary>
    Public Sub ApplyEndOfMonth(ByVal startIndex As Integer, ByVal Direction As ComponentModel.ListSortDirection)

        Dim endIndex As Integer = 0
        Dim increment As Integer = 1
        If (Direction = ComponentModel.ListSortDirection.Descending) Then
            increment = -1
        End If
        If (Direction = ComponentModel.ListSortDirection.Ascending) Then
            endIndex = Me.Count - 1
        Else
            endIndex = 0
        End If

        Dim d As DateTime = Me(startIndex).EndDate
        Dim day As Integer = d.Day
        Dim endOfMonth As Boolean = (day = DateTime.DaysInMonth(d.Year, d.Month))

        For i As Integer = startIndex + increment To endIndex Step increment
            Dim year As Integer = Me(i).EndDate.Year
            Dim month As Integer = Me(i).EndDate.Month
            If (endOfMonth) Then
                Me(i).EndDate = New DateTime(year, month, DateTime.DaysInMonth(year, month))
            Else
                Me(i).EndDate = New DateTime(year, month, Math.Min(day, DateTime.DaysInMonth(year, month)))
            End If
        Next

    End Sub

    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
        MyBase.OnChildChanged(e)
        ' Only EndDate changes start the sweep. Every period is rechecked, including the changed
        ' one, because EndDateValidation compares each period against all the others.
        If e.PropertyChangedArgs IsNot Nothing AndAlso e.PropertyChangedArgs.PropertyName = Period._EndDateProperty.Name Then
            For Each item As Period In Me
                item.CheckDates()
            Next
        End If
    End Sub

#Region "Factory Methods"

    Private Sub New()
        ' require use of factory methods
    End Sub

    Public Shared Function GetList() As PeriodList
        Return DataPortal.Fetch(Of PeriodList)()
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' The procedure returns two result sets: first the periods, then the role rows. The reader
    ''' moves to the second set once, and each period then reads its own roles from it in list
    ''' order.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch()
        RaiseListChangedEvents = False
        Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using Cmd As SqlClient.SqlCommand = Ctx.Connection.CreateCommand
                With Cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[gl].[getPeriod]"
                    Using DR As ExtendedSafeDataReader = New ExtendedSafeDataReader(.ExecuteReader)
                        While DR.Read
                            Add(Period.GetObject(DR))
                        End While

                        DR.NextResult()
                        For Each item As Period In Me
                            item.LoadRoles(DR)
                        Next
                    End Using
                End With
            End Using
        End Using
        RaiseListChangedEvents = True
    End Sub

    <Transactional(TransactionalTypes.TransactionScope, 600)>
    Protected Overrides Sub DataPortal_Update()

        Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ' Captured before saving, because saving clears the dirty flags that DateChanged
            ' reads. Ordering by Year picks the earliest year that has a changed period.
            Dim changed = Me.OrderBy(Function(obj) obj.Year).FirstOrDefault(Function(obj) obj.DateChanged)
            For Each item As Period In Me
                DataPortal.UpdateChild(Me)
            Next

            If (changed IsNot Nothing) Then
                Using Cmd = Ctx.Connection.CreateCommand
                    With Cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[gl].[refreshAccountMovement]"
                        ' This is 540 seconds, which is shorter than the 600-second limit set on
                        ' the transaction.
                        .CommandTimeout = 9 * 60
                        .Parameters.AddWithValue("@YearId", changed.Year)
                        .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
        End Using

    End Sub

#End Region

End Class
End Namespace
