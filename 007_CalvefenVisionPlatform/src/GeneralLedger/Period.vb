' A general ledger period with a year, descriptions, start and end dates and a list of per-role
' permissions, held as a child of PeriodList. Its start date is not typed in directly: a rule on
' EndDate derives it from the previous period in the parent list, and a second rule rejects end
' dates that overlap earlier or later periods, ordered by Id. PeriodList re-runs both rules on
' every period through CheckDates whenever any end date changes. Saving goes through
' DoInsertUpdate, which merges the row, takes back the database Id and then saves the roles with
' this period as their parent.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Services
Imports Calvefen.Vision.Platform.Core.Utilities
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Admin

Namespace GeneralLedger
<Serializable()> _
Public Class Period
    Inherits CalvefenGeneralBusinessBase(Of Period)


#Region " Business Methods "

    Public Shared _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Public Shared _YearProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Year)
    Public Property Year() As Integer
        Get
            Return GetProperty(_YearProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_YearProperty, value)
        End Set
    End Property

    Public Shared _YearDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.YearDescription)
    Public Property YearDescription() As String
        Get
            Return GetProperty(_YearDescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_YearDescriptionProperty, value)
        End Set
    End Property

    Public Shared _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    Public Shared _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
    Public Property StartDate() As DateTime
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(ByVal value As DateTime)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property

    Public Shared _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
    Public Property EndDate() As DateTime
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(ByVal value As DateTime)
            SetProperty(_EndDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' True when StartDate or EndDate has been edited since the last load or save. PeriodList reads
    ''' it before saving to choose which year needs its account movements refreshed.
    ''' </summary>
    Public ReadOnly Property DateChanged() As Boolean
        Get
            Return (FieldManager.IsFieldDirty(_StartDateProperty) OrElse FieldManager.IsFieldDirty(_EndDateProperty))
        End Get
    End Property

    Public Shared _RolesProperty As PropertyInfo(Of PeriodRoleList) = RegisterProperty(Of PeriodRoleList)(Function(c) c.Roles)
    Public Property Roles() As PeriodRoleList
        Get
            Return GetProperty(_RolesProperty)
        End Get
        Friend Set(ByVal value As PeriodRoleList)
            ' LoadProperty lets PeriodList.ApplyPermission swap in a whole new role list without
            ' going through the rules and dirty tracking that SetProperty applies.
            LoadProperty(_RolesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Sums up the role list as three states: True when every role is selected, False when none is,
    ''' and Nothing when the roles are mixed. Setting True or False applies that choice to all
    ''' roles, while setting Nothing leaves the roles unchanged.
    ''' </summary>
    Public Property Allowed As Boolean?
        Get
            If Roles.EverythingSelected Then Return True
            If Roles.NothingSelected Then Return False
            Return Nothing
        End Get
        Set(value As Boolean?)
            If (value.HasValue) Then
                If (value = True) Then
                    Roles.SetAll()
                Else
                    Roles.SetNone()
                End If
            End If
        End Set
    End Property

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' Both rules are keyed to EndDate. A new end date therefore recomputes StartDate and is
        ' also checked against the other periods in the list.
        ValidationRules.AddRule(AddressOf SetStartDate, _EndDateProperty)
        ValidationRules.AddRule(AddressOf EndDateValidation, _EndDateProperty)
    End Sub

    ''' <summary>
    ''' Always returns True, so it never blocks a save. It only acts for a period that is in a list
    ''' and already valid. At index 1 or later, StartDate is the day after the previous period's
    ''' EndDate, so a previous period ending on the 31st makes this one start on the 1st of the next
    ''' month. At index 0, it is the first day of this period's own end month. An index of -1 leaves
    ''' StartDate alone.
    ''' </summary>
    Private Shared Function SetStartDate(target As Period, e As RuleArgs) As Boolean
        If (target.Parent IsNot Nothing AndAlso target.IsValid) Then
            Dim list As PeriodList = DirectCast(target.Parent, PeriodList)
            Dim i As Integer = (list.IndexOf(target))
            If (i >= 1) Then
                target.StartDate = list(i - 1).EndDate.AddDays(1)
            ElseIf (i = 0) Then
                Dim d As DateTime = list(i).EndDate
                target.StartDate = New DateTime(d.Year, d.Month, 1)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Orders periods by Id, not by list position. Every period with a lower Id must end strictly
    ''' before this one, and every period with a higher Id must end strictly after it. Equal end
    ''' dates fail too: if the prior period ends on the 30th, ending this one on the 30th gives the
    ''' first message. The period itself has the same Id and is skipped.
    ''' </summary>
    Private Shared Function EndDateValidation(target As Period, e As RuleArgs) As Boolean
        If (target.Parent IsNot Nothing) Then
            Dim List As PeriodList = DirectCast(target.Parent, PeriodList)
            For Each item As Period In List
                If (item.Id < target.Id) Then
                    If (item.EndDate >= target.EndDate) Then
                        e.Description = "This date is before a prior period."
                        Return False
                    End If
                ElseIf (item.Id > target.Id) Then
                    If (target.EndDate >= item.EndDate) Then
                        e.Description = "This date invalidates future periods."
                        Return False
                    End If
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Re-runs both EndDate rules. PeriodList calls it for every sibling, because one period's end
    ''' date can make another period valid or invalid.
    ''' </summary>
    Friend Sub CheckDates()
        ValidationRules.CheckRules(_EndDateProperty)
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function NewObject() As Period
        Return DataPortal.CreateChild(Of Period)()
    End Function

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As Period
        Return DataPortal.FetchChild(Of Period)(dr)
    End Function

    Friend Sub LoadRoles(ByVal dr As ExtendedSafeDataReader)
        ' Builds the roles from the shared reader for this period's Id. DataPortal_Fetch calls it
        ' only after moving the reader to the second result set.
        LoadProperty(_RolesProperty, PeriodRoleList.GetList(Id, dr))
    End Sub

    Private Sub New()
    End Sub

#End Region

#Region "Child Data Access"

    Protected Overrides Sub Child_Create()
        ' A new period gets its Id from GetNextId and a Year of -1. That Id is sent as @PeriodId
        ' on the first save and then replaced by the value the procedure returns.
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_YearProperty, -1)
        MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Maps the columns PeriodId, PeriodDescription, YearDescription, YearId, StartDate and EndDate
    ''' from the current row.
    ''' </summary>
    Protected Overloads Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
        With dr
            LoadProperty(_IdProperty, .GetInteger("PeriodId"))
            LoadProperty(_DescriptionProperty, .GetString("PeriodDescription"))
            LoadProperty(_YearDescriptionProperty, .GetString("YearDescription"))
            LoadProperty(_YearProperty, .GetInteger("YearId"))
            LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
            LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
        End With
    End Sub

    Protected Overrides Sub Child_Insert()
        DoInsertUpdate()
    End Sub

    Protected Overrides Sub Child_Update()
        DoInsertUpdate()
    End Sub

    Protected Overrides Sub Child_DeleteSelf()
        'Nothing to delete
        MyBase.Child_DeleteSelf()
    End Sub

    ' Insert and Update methods have been placed into a common private sub
    Private Sub DoInsertUpdate()
        Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using Cmd As SqlClient.SqlCommand = Ctx.Connection.CreateCommand
                With Cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[gl].[mergePeriod]"
                    ' @PeriodId goes both in and out: the merge procedure receives the current Id
                    ' and returns the stored key. That key is loaded back below, so a generated Id
                    ' is replaced by the database one.
                    .Parameters.AddWithValue("@PeriodId", ReadProperty(_IdProperty)).Direction = ParameterDirection.InputOutput
                    .Parameters.AddWithValue("@YearId", ReadProperty(_YearProperty))
                    .Parameters.AddWithValue("@Description", ReadProperty(_DescriptionProperty))
                    .Parameters.AddWithValue("@StartDate", ReadProperty(_StartDateProperty))
                    .Parameters.AddWithValue("@EndDate", ReadProperty(_EndDateProperty))
                    .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")

                    .ExecuteNonQuery()

                    LoadProperty(_IdProperty, DirectCast(.Parameters("@PeriodId").Value, Integer))

                    ' IsNew chooses whether a Create or an Update entry is logged. Children are
                    ' updated only after the Id has been reloaded, so PeriodRole rows are written
                    ' under the database Id.
                    ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                    ' Pass update down to child object(s)
                    FieldManager.UpdateChildren(Me)
                End With
            End Using

        End Using
    End Sub

#End Region

End Class
End Namespace
