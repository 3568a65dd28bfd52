' Reports general-ledger turnover for the three highest-numbered years and decides whether a given
' year may still be processed under a licensed turnover limit. DataPortal.Fetch builds an object
' through the private constructor and DataPortal_Fetch. DataPortal_Fetch runs one SQL query and
' passes its ordered rows to UpdateYear three times to fill the year slots. A shared instance and
' its fetch time form a cache used by every caller: GetObject fills it once, and Refresh refetches
' it when forced, missing or older than five minutes, then copies its values onto the object it is
' called on. CanProcess calls Refresh before comparing the requested year's turnover with
' TurnoverLimit.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Utilities
Imports Calvefen.Vision.Platform.Licensing

Namespace Licensing.Enquiry

    <Serializable()>
    Public Class TurnoverStatusInfo
        Inherits CalvefenReadOnlyBase(Of TurnoverStatusInfo)

#Region " Singleton Data Management "

        ''' <summary>
        ''' Cached result shared by all callers. It is Nothing until the first GetObject or Refresh
        ''' fetches it from the database.
        ''' </summary>
        Private Shared instance As TurnoverStatusInfo = Nothing
        ''' <summary>
        ''' Time the shared instance was last fetched, which Refresh uses to decide when the cache
        ''' has expired. An empty instance forces a fetch whatever this holds.
        ''' </summary>
        Private Shared alarmRefresh As DateTime = Date.Now

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Always 1, whatever data is loaded.
                Return 1
            End Get
        End Property

        Private Shared ReadOnly _YearOneIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.YearOneId)

        Public ReadOnly Property YearOneId() As Integer
            Get
                Return GetProperty(_YearOneIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _YearTwoIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.YearTwoId)

        Public ReadOnly Property YearTwoId() As Integer
            Get
                Return GetProperty(_YearTwoIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _YearThreeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.YearThreeId)

        Public ReadOnly Property YearThreeId() As Integer
            Get
                Return GetProperty(_YearThreeIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _YearOneDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.YearOneDescription)

        Public ReadOnly Property YearOneDescription() As String
            Get
                Return GetProperty(_YearOneDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _YearTwoDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.YearTwoDescription)

        Public ReadOnly Property YearTwoDescription() As String
            Get
                Return GetProperty(_YearTwoDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _YearThreeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.YearThreeDescription)

        Public ReadOnly Property YearThreeDescription() As String
            Get
                Return GetProperty(_YearThreeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _YearOneTurnoverProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.YearOneTurnover)

        Public ReadOnly Property YearOneTurnover() As Decimal
            Get
                Return GetProperty(_YearOneTurnoverProperty)
            End Get
        End Property

        Private Shared ReadOnly _YearTwoTurnoverProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.YearTwoTurnover)

        Public ReadOnly Property YearTwoTurnover() As Decimal
            Get
                Return GetProperty(_YearTwoTurnoverProperty)
            End Get
        End Property

        Private Shared ReadOnly _YearThreeTurnoverProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.YearThreeTurnover)

        Public ReadOnly Property YearThreeTurnover() As Decimal
            Get
                Return GetProperty(_YearThreeTurnoverProperty)
            End Get
        End Property

        ''' <summary>
        ''' A slot is in use only when a row was loaded into it. Slots left at the constructor's Id
        ''' of 0, for example when the query returns fewer than three rows, report False.
        ''' </summary>
        Public ReadOnly Property UseYearOne() As Boolean
            Get
                Return (YearOneId <> 0)
            End Get
        End Property

        Public ReadOnly Property UseYearTwo() As Boolean
            Get
                Return (YearTwoId <> 0)
            End Get
        End Property

        Public ReadOnly Property UseYearThree() As Boolean
            Get
                Return (YearThreeId <> 0)
            End Get
        End Property

        Private Shared ReadOnly _TurnoverLimitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TurnoverLimit)

        Public ReadOnly Property TurnoverLimit() As Decimal
            Get
                Return GetProperty(_TurnoverLimitProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from the license feature rights on every call. When False, DataPortal_Fetch skips
        ''' the query and CanProcess skips the turnover comparison.
        ''' </summary>
        Public Shared ReadOnly Property UseTurnoverLimits() As Boolean
            Get
                Return LicenseRights.FeatureRights.HasTurnoverLimit
            End Get
        End Property

        ''' <summary>
        ''' Years are matched by Id in slot order, and the first matching slot decides. The
        ''' comparison is strict: with a limit of 500000, a turnover of 499999.99 passes and 500000
        ''' fails. An Id matching none of the slots is allowed. A YearId of 0 matches the first
        ''' unused slot, whose Id is 0, and returns False.
        ''' </summary>
        Public Function CanProcess(YearId As Integer) As Boolean

            If UseTurnoverLimits() Then
                ' Copies the cached figures onto this object first, so the comparison uses values
                ' at most five minutes old.
                Refresh(False)

                Select Case YearId

                    Case YearOneId
                        Return UseYearOne AndAlso (YearOneTurnover < TurnoverLimit)

                    Case YearTwoId
                        Return UseYearTwo AndAlso (YearTwoTurnover < TurnoverLimit)

                    Case YearThreeId
                        Return UseYearThree AndAlso (YearThreeTurnover < TurnoverLimit)

                    Case Else
                        Return True
                End Select
            End If

        End Function

        ''' <summary>
        ''' Force skips the age check. Duration makes the age absolute, so a clock moved back by
        ''' five minutes or more also triggers a refetch. Fetched at 10:00, a call at 10:04 reuses
        ''' the cache and a call at 10:05 refetches.
        ''' </summary>
        Public Sub Refresh(Optional Force As Boolean = False)

            If Force OrElse instance Is Nothing OrElse _
                Date.Now.Subtract(alarmRefresh).Duration.TotalMilliseconds >= 300000 Then
                instance = DataPortal.Fetch(Of TurnoverStatusInfo)()
                alarmRefresh = Date.Now
            End If

            ' Copies values from the current shared object onto this one rather than replacing the
            ' reference, so callers holding this object see the refreshed figures.
            With instance
                LoadProperty(_YearOneIdProperty, .YearOneId)
                LoadProperty(_YearOneDescriptionProperty, .YearOneDescription)
                LoadProperty(_YearOneTurnoverProperty, .YearOneTurnover)
                LoadProperty(_YearTwoIdProperty, .YearTwoId)
                LoadProperty(_YearTwoDescriptionProperty, .YearTwoDescription)
                LoadProperty(_YearTwoTurnoverProperty, .YearTwoTurnover)
                LoadProperty(_YearThreeIdProperty, .YearThreeId)
                LoadProperty(_YearThreeDescriptionProperty, .YearThreeDescription)
                LoadProperty(_YearThreeTurnoverProperty, .YearThreeTurnover)
                LoadProperty(_TurnoverLimitProperty, .TurnoverLimit)
            End With

        End Sub

        Public Shared Function CanAccess() As Boolean
            ' The access key is this type's full name, so renaming or moving the class changes
            ' which permission is checked.
            Return Platform.Security.Principal.CurrentPrincipal.CanAccessObject(GetType(TurnoverStatusInfo).FullName)
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Every slot starts at Id 0 with an empty description and zero turnover, so any slot the
        ''' query leaves unfilled reports as unused. The limit comes from the license even when no
        ''' query runs.
        ''' </summary>
        Private Sub New()

            LoadProperty(_YearOneIdProperty, 0)
            LoadProperty(_YearOneDescriptionProperty, "")
            LoadProperty(_YearOneTurnoverProperty, Decimal.Zero)
            LoadProperty(_YearTwoIdProperty, 0)
            LoadProperty(_YearTwoDescriptionProperty, "")
            LoadProperty(_YearTwoTurnoverProperty, Decimal.Zero)
            LoadProperty(_YearThreeIdProperty, 0)
            LoadProperty(_YearThreeDescriptionProperty, "")
            LoadProperty(_YearThreeTurnoverProperty, Decimal.Zero)
            LoadProperty(_TurnoverLimitProperty, LicenseRights.FeatureRights.TurnoverLimit)

        End Sub

#End Region

#Region " Data Access Methods "

        ''' <summary>
        ''' Fetches only when nothing is cached and never expires the cache. A long-held result is
        ''' updated only through Refresh.
        ''' </summary>
        Public Shared Function GetObject() As TurnoverStatusInfo

            If instance Is Nothing Then
                instance = DataPortal.Fetch(Of TurnoverStatusInfo)()
                alarmRefresh = Date.Now
            End If
            Return instance

        End Function

        Private Sub DataPortal_Fetch()

            ' Without a licensed turnover limit no query runs, and the object keeps its
            ' constructor defaults.
            If UseTurnoverLimits() Then
                Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                        cmd.CommandType = CommandType.Text
                        ' The derived table takes the three highest YearIds from gl.Year and finds
                        ' each year's first and last PeriodId. Movements in that range are summed
                        ' as Credit minus Debit, but only on accounts whose first segment has a
                        ' profit-and-loss, credit-type base account type. Inner joins drop any
                        ' year with no such movements, and rows return in ascending YearId order.
                        cmd.CommandText = _
"SELECT PR.YearId, PR.Description, SUM(AM.Credit - AM.Debit) AS Turnover " & _
"FROM   (SELECT P1.YearId, Y.Description, MIN(P1.PeriodId) AS StartPeriod , MAX(P1.PeriodId) AS EndPeriod " & _
"FROM   [gl].[Period] P1 " & _
"INNER JOIN [gl].[Period] P2 ON P1.YearId = P2.YearId " & _
"INNER JOIN (SELECT TOP(3) * FROM gl.Year ORDER BY YearId DESC) AS Y ON Y.YearId = P2.YearId " & _
"GROUP BY P1.YearId, Y.Description) AS PR " & _
"CROSS JOIN gl.AccountMovement AM " & _
"INNER JOIN gl.Account A ON A.AccountId = AM.AccountId AND PeriodId BETWEEN PR.StartPeriod AND PR.EndPeriod " & _
"INNER JOIN gl.Segment S ON S.SegmentId = A.Segment1 " & _
"INNER JOIN gl.AccountType AT ON AT.AccountTypeId = S.AccountTypeId " & _
"INNER JOIN gl.BaseAccountType AS BAT ON BAT.IsProfitAndLoss = 1 AND BAT.IsCreditType = 1  AND BAT.BaseAccountTypeId = AT.BaseAccountTypeId " & _
"GROUP BY PR.YearId, PR.Description " & _
"ORDER BY PR.YearId ASC"

                        ' Rows fill the slots in order, so YearOne gets the lowest returned year.
                        ' If only two rows come back, the third call finds no row and YearThree
                        ' keeps Id 0.
                        Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                            UpdateYear(_YearOneIdProperty, _YearOneDescriptionProperty, _YearOneTurnoverProperty, dr)
                            UpdateYear(_YearTwoIdProperty, _YearTwoDescriptionProperty, _YearTwoTurnoverProperty, dr)
                            UpdateYear(_YearThreeIdProperty, _YearThreeDescriptionProperty, _YearThreeTurnoverProperty, dr)
                        End Using

                        ' Reloads the limit after the query so it matches the license rights at
                        ' fetch time.
                        LoadProperty(_TurnoverLimitProperty, LicenseRights.FeatureRights.TurnoverLimit)

                    End Using
                End Using
            End If

        End Sub

        ''' <summary>
        ''' Reads one row per call. When no row remains, the slot is left untouched, which keeps
        ''' unused slots at the constructor defaults.
        ''' </summary>
        Private Sub UpdateYear(YearId As PropertyInfo(Of Integer), YearDescription As PropertyInfo(Of String), Turnover As PropertyInfo(Of Decimal), dr As ExtendedSafeDataReader)

            If dr.Read Then
                LoadProperty(YearId, dr.GetInteger("YearId"))
                LoadProperty(YearDescription, dr.GetString("Description"))
                LoadProperty(Turnover, dr.GetDecimal("Turnover"))
            End If

        End Sub

#End Region


    End Class

End Namespace
