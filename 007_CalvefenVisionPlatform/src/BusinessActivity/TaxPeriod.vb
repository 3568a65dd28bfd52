' These types model the monthly tax periods of a tax year using CSLA business objects. Editable
' TaxPeriod children live in a TaxPeriodList, which either builds twelve consecutive monthly
' periods from year criteria or loads rows from a reader supplied by its caller. Each period is
' saved through one merge stored procedure, keyed to its parent TaxYear. Changing a period's
' EndDate triggers a rule that moves the next period's StartDate, so periods stay contiguous up to
' period 12, which marks the year end. The read-only TaxPeriodInfo and TaxPeriodInfoList types
' hold a flat snapshot of every period joined to its year description.
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core

Namespace BusinessActivity


    ''' <summary>
    ''' Editable child period whose editability depends on IsClosed and PeriodNumber. Period 12 is
    ''' treated as the year's last period by both the write checks and the validation rules.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class TaxPeriod
        Inherits CalvefenBusinessBase(Of TaxPeriod)

        ''' <summary>
        ''' Read-only; its value comes from GetNextId on create or from the TaxPeriodId column on
        ''' fetch, and it is sent to the merge procedure as the key.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The 50-character limit matches the names TaxPeriodList generates: at most 47 characters
        ''' of the year description, then "-" and a two-digit period number.
        ''' </summary>
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Description of the tax period
        ''' </summary>
        <Required(), StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' CanWriteProperty never grants write access to StartDate, so it changes only at load time
        ''' or through the previous period's EndDate rule, which uses BypassPropertyChecks.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        ''' <summary>
        ''' Start date of the period
        ''' </summary>
        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Setting EndDate runs both rules registered in AddBusinessRules: the cascade to the next
        ''' period and the range validation.
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        ''' <summary>
        ''' End date of the period
        ''' </summary>
        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loaded from the database and never set here except to False on create. While it is True,
        ''' CanWriteProperty refuses every property.
        ''' </summary>
        Private Shared ReadOnly _IsClosedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsClosed)
        ''' <summary>
        ''' Indicates if the period is closed
        ''' </summary>
        Public ReadOnly Property IsClosed() As Boolean
            Get
                Return GetProperty(_IsClosedProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Tax)
        ''' <summary>
        ''' Indicates if the period is for tax
        ''' </summary>
        Public Property Tax() As Boolean
            Get
                Return GetProperty(_TaxProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_TaxProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PayrollProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Payroll)
        ''' <summary>
        ''' Indicates if the period is for payroll
        ''' </summary>
        Public Property Payroll() As Boolean
            Get
                Return GetProperty(_PayrollProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_PayrollProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _WithHoldingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.WithHolding)
        ''' <summary>
        ''' Indicates if the period is for withholding tax processing
        ''' </summary>
        Public Property WithHolding() As Boolean
            Get
                Return GetProperty(_WithHoldingProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_WithHoldingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Numbered 1 to 12 by TaxPeriodList.Child_Create. The rules use this number to find the
        ''' next sibling (number + 1) and the year-end period (number 12).
        ''' </summary>
        Private Shared ReadOnly _PeriodNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PeriodNumber)
        ''' <summary>
        ''' Period number
        ''' </summary>
        Public ReadOnly Property PeriodNumber() As Integer
            Get
                Return GetProperty(_PeriodNumberProperty)
            End Get
        End Property
        ''' <summary>
        ''' Determines if the user can modify a property or not.
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <returns></returns>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' The closed check comes first, so a closed period stays locked regardless of the
            ' property-specific rules below.
            If IsClosed Then Return False
            If (propertyName = _StartDateProperty.Name) Then Return False
            ' Period 12's end date is the year end, so it is locked here; the rules also skip
            ' period 12.
            If (propertyName = _EndDateProperty.Name) AndAlso (PeriodNumber = 12) Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Both rules are attached to EndDate. EndDateUpdated is registered with an explicit
        ''' priority of 0, and EndDateValidated uses the default.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of TaxPeriod)(AddressOf EndDateUpdated, _EndDateProperty, 0)
            ValidationRules.AddRule(Of TaxPeriod)(AddressOf EndDateValidated, _EndDateProperty)
        End Sub

        ''' <summary>
        ''' Never reports a broken rule because it always returns True; it exists only for its side
        ''' effect. If period 3's end moves to the 20th of its month, period 4's StartDate becomes
        ''' the 21st.
        ''' </summary>
        Private Shared Function EndDateUpdated(ByVal target As TaxPeriod, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' A period with no parent list has no siblings, so nothing cascades.
            If (Not target.Parent Is Nothing) Then
                '\\ If we're modifying the last period of the year, do not update the siblings (its the end of the year after all!)
                If target.PeriodNumber < 12 Then
                    Using target.BypassPropertyChecks()
                        Dim parent As TaxPeriodList = target.Parent

                        '\\ Get the sibling
                        Dim sibling As TaxPeriod = parent.First(Function(obj) obj.PeriodNumber = (target.PeriodNumber + 1))

                        ' The sibling's own bypass is needed because CanWriteProperty always
                        ' refuses StartDate.
                        Using sibling.BypassPropertyChecks
                            sibling.StartDate = target.EndDate.AddDays(1)
                            ' Re-running the sibling's EndDate rules validates its end against the
                            ' new start. It also triggers the sibling's EndDateUpdated, so the
                            ' chain re-applies start dates through to period 12.
                            sibling.ValidationRules.CheckRules(_EndDateProperty)
                        End Using
                    End Using
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' End date must be >= Start date and not later than the end date of the year
        ''' </summary>
        Private Shared Function EndDateValidated(ByVal target As TaxPeriod, ByVal e As Csla.Validation.RuleArgs) As Boolean
            '\\ If we're modifying the last period (December), then skip this rule (validation of year end is handled at year level)
            If (Not target.Parent Is Nothing) AndAlso (target.PeriodNumber < 12) Then
                ' The year end is read from period 12 of the same list. For example, if period 12
                ' ends on the 31st of a month, an earlier period ending after that day fails here.
                If target.EndDate > DirectCast(target.Parent, TaxPeriodList).First(Function(obj) obj.PeriodNumber = 12).EndDate Then
                    e.Description = "The end date cannot be greater than the end date of the year"
                    Return False
                End If

                ' This check runs after the cascade has moved StartDate, so it compares against
                ' the current start date.
                If target.EndDate < target.StartDate Then
                    e.Description = "The end date cannot be less than the start date of the period"
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Private so that instances come only through the DataPortal factories.
        ''' DisableIEditableObject turns off the base class's IEditableObject handling.
        ''' </summary>
        Private Sub New()
            '\\ for serialization
            DisableIEditableObject = True
        End Sub

#Region " Factory Methods "

        ''' <summary>
        ''' Reads the reader's current row; the caller must already have advanced it with Read.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As TaxPeriod
            Return DataPortal.FetchChild(Of TaxPeriod)(dr)
        End Function

        ''' <summary>
        ''' The arguments are passed in order to Child_Create through the data portal.
        ''' </summary>
        Friend Shared Function NewObject(ByVal PeriodNumber As Integer, ByVal StartDate As Date, ByVal EndDate As Date, ByVal Description As String, ByVal Tax As Boolean, ByVal Payroll As Boolean, ByVal Withholding As Boolean) As TaxPeriod
            Return DataPortal.CreateChild(Of TaxPeriod)(PeriodNumber, StartDate, EndDate, Description, Tax, Payroll, Withholding)
        End Function

#End Region

#Region " Data Access "

#Region " Create "

        ''' <summary>
        ''' LoadProperty bypasses authorization and rules, so StartDate and EndDate can be set even
        ''' though CanWriteProperty forbids editing StartDate. The base Child_Create runs last,
        ''' after all values are in place.
        ''' </summary>
        Private Overloads Sub Child_Create(ByVal PeriodNumber As Integer, ByVal StartDate As Date, ByVal EndDate As Date, ByVal Description As String, ByVal Tax As Boolean, ByVal Payroll As Boolean, ByVal Withholding As Boolean)
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_IsClosedProperty, False)
            LoadProperty(_PeriodNumberProperty, PeriodNumber)
            LoadProperty(_StartDateProperty, StartDate)
            LoadProperty(_EndDateProperty, EndDate)
            LoadProperty(_DescriptionProperty, Description)
            LoadProperty(_TaxProperty, Tax)
            LoadProperty(_PayrollProperty, Payroll)
            LoadProperty(_WithHoldingProperty, Withholding)

            MyBase.Child_Create()
        End Sub

#End Region

#Region " Fetch "

        ''' <summary>
        ''' The reader must supply these exact column names; TaxPeriodList.Child_Fetch calls this
        ''' once per row.
        ''' </summary>
        Protected Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("TaxPeriodId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_PeriodNumberProperty, .GetInteger("PeriodNumber"))
                LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
                LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
                LoadProperty(_IsClosedProperty, .GetBoolean("IsClosed"))
                LoadProperty(_TaxProperty, .GetBoolean("Tax"))
                LoadProperty(_PayrollProperty, .GetBoolean("Payroll"))
                LoadProperty(_WithHoldingProperty, .GetBoolean("WithHolding"))
            End With
        End Sub

#End Region

#Region " Insert "

        ''' <summary>
        ''' Insert and update share one merge procedure, which receives the same parameters for both
        ''' cases.
        ''' </summary>
        Protected Sub Child_Insert(ByVal parent As TaxYear)
            DoInsertUpdate(parent)
        End Sub

#End Region

#Region " Update "

        Protected Sub Child_Update(ByVal parent As TaxYear)
            DoInsertUpdate(parent)
        End Sub

#End Region

#Region " Delete Self "
        ''' <summary>
        ''' Any attempt to delete a period throws, so periods can only be created with their year or
        ''' changed.
        ''' </summary>
        Private Sub Child_DeleteSelf(ByVal parent As TaxYear)
            Throw New InvalidProgramException("Cannot delete a tax period")
        End Sub
#End Region

#Region " DoInsertUpdate "
        ''' <summary>
        ''' Inserts or updates the tax period in the database.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal parent As TaxYear)
            ' Opens a platform connection for one merge call that writes every property, along
            ' with audit values.
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ba].[mergeTaxPeriod]"
                    ' Bypassing property checks lets every property be read for the parameters
                    ' without going through authorization.
                    Using BypassPropertyChecks
                        With cmd
                            .Parameters.AddWithValue("@TaxPeriodId", Id)
                            .Parameters.AddWithValue("@TaxYearId", parent.Id)
                            .Parameters.AddWithValue("@Description", Description)
                            .Parameters.AddWithValue("@PeriodNumber", PeriodNumber)
                            .Parameters.AddWithValue("@StartDate", StartDate)
                            .Parameters.AddWithValue("@EndDate", EndDate)
                            .Parameters.AddWithValue("@Tax", Tax)
                            .Parameters.AddWithValue("@Payroll", Payroll)
                            .Parameters.AddWithValue("@WithHolding", WithHolding)
                            .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                            ' Sent as input and output: the current LastModifiedOn value goes in,
                            ' and the procedure's value comes back in the same parameter.
                            .Parameters.AddWithValue("@LastModifiedOn", LastModifiedOn).Direction = ParameterDirection.InputOutput
                            .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                            .ExecuteNonQuery()
                            ' The procedure's returned timestamp replaces the object's
                            ' last-modified value after the call.
                            _LastModifiedDateTime = DirectCast(.Parameters("@LastModifiedOn").Value, Date)
                        End With
                    End Using
                End Using
            End Using
        End Sub
#End Region

#End Region

    End Class

    ''' <summary>
    ''' Read-only snapshot of one period, with its year's id and description included so callers
    ''' don't need a separate lookup of the TaxYear.
    ''' </summary>
    <Serializable()> _
    Public Class TaxPeriodInfo
        Inherits CalvefenReadOnlyBase(Of TaxPeriodInfo)

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _TaxYearId As Integer
        Public ReadOnly Property TaxYearId() As Integer
            Get
                Return _TaxYearId
            End Get
        End Property

        Private _Year As String
        Public ReadOnly Property Year() As String
            Get
                Return _Year
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _StartDate As Date
        Public ReadOnly Property StartDate() As Date
            Get
                Return _StartDate
            End Get
        End Property

        Private _EndDate As Date
        Public ReadOnly Property EndDate() As Date
            Get
                Return _EndDate
            End Get
        End Property

        Private _IsClosed As Boolean
        Public ReadOnly Property IsClosed() As Boolean
            Get
                Return _IsClosed
            End Get
        End Property

        Private _Tax As Boolean
        Public ReadOnly Property Tax() As Boolean
            Get
                Return _Tax
            End Get
        End Property

        Private _Payroll As Boolean
        Public ReadOnly Property Payroll() As Boolean
            Get
                Return _Payroll
            End Get
        End Property

        Private _WithHolding As Boolean
        Public ReadOnly Property WithHolding() As Boolean
            Get
                Return _WithHolding
            End Get
        End Property

        Private _PeriodNumber As Integer
        Public ReadOnly Property PeriodNumber() As Integer
            Get
                Return _PeriodNumber
            End Get
        End Property

        Private Sub New()
            '\\ for serialization
        End Sub

#Region " Factory Methods "

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As TaxPeriodInfo
            Return DataPortal.FetchChild(Of TaxPeriodInfo)(dr)
        End Function

#End Region

#Region " Data Access "

#Region " Fetch "

        ''' <summary>
        ''' TaxYearDescription is the alias produced by the join in
        ''' TaxPeriodInfoList.DataPortal_Fetch; it fills Year.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("TaxPeriodId")
                _TaxYearId = .GetInteger("TaxYearId")
                _Year = .GetString("TaxYearDescription")
                _Description = .GetString("Description")
                _PeriodNumber = .GetInteger("PeriodNumber")
                _StartDate = .GetDateTime("StartDate")
                _EndDate = .GetDateTime("EndDate")
                _IsClosed = .GetBoolean("IsClosed")
                _Tax = .GetBoolean("Tax")
                _Payroll = .GetBoolean("Payroll")
                _WithHolding = .GetBoolean("WithHolding")
            End With
        End Sub

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Read-only list of every tax period across all years.
    ''' </summary>
    <Serializable()> _
    Public Class TaxPeriodInfoList
        Inherits CalvefenReadOnlyListBase(Of TaxPeriodInfoList, TaxPeriodInfo)

#Region " Data Access "

        ''' <summary>
        ''' IsReadOnly is cleared so Add can run during the load, and list-changed events are
        ''' suppressed to avoid one notification per row. Both are restored after the reader closes.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' String.Format has no placeholders here, so the text is used as-is. There is
                    ' no WHERE or ORDER BY clause, so every period of every year is returned in
                    ' whatever order the server chooses.
                    cmd.CommandText = String.Format("SELECT TP.TaxPeriodId, " & _
                                                    "       TP.TaxYearId, " & _
                                                    "       TP.Description, " & _
                                                    "       TP.PeriodNumber, " & _
                                                    "       TP.StartDate, " & _
                                                    "       TP.EndDate, " & _
                                                    "       TP.Tax, " & _
                                                    "       TP.Payroll, " & _
                                                    "       TP.WithHolding, " & _
                                                    "       TP.IsClosed, " & _
                                                    "       TY.Description AS TaxYearDescription " & _
                                                    " FROM BA.TaxPeriod TP " & _
                                                    " INNER JOIN BA.TaxYear TY " & _
                                                    "    ON TP.TaxYearId = TY.TaxYearId")

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Add(TaxPeriodInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub


#End Region

    End Class

    ''' <summary>
    ''' Editable list holding a tax year's periods. EndDateUpdated casts a period's Parent to this
    ''' type to reach the other periods.
    ''' </summary>
    <Serializable()> _
    Public Class TaxPeriodList
        Inherits CalvefenBusinessListBase(Of TaxPeriodList, TaxPeriod)

#Region " Factory Methods "

        Friend Shared Function GetList(ByVal dr As ExtendedSafeDataReader) As TaxPeriodList
            Return DataPortal.FetchChild(Of TaxPeriodList)(dr)
        End Function

        Friend Shared Function NewList(ByVal criteria As NewTaxYearCriteria) As TaxPeriodList
            Return DataPortal.CreateChild(Of TaxPeriodList)(criteria)
        End Function

#End Region

#Region " Data Access "

#Region "Create"
        ''' <summary>
        ''' Builds twelve contiguous monthly periods. If criteria.StartDate is the 1st of a month M,
        ''' period i covers month M+i-1 from its 1st to its last day, because
        ''' AddMonths(i).AddDays(-1) gives the day before the next period starts.
        ''' </summary>
        Private Overloads Sub Child_Create(ByVal criteria As NewTaxYearCriteria)

            RaiseListChangedEvents = False
            For i As Integer = 1 To 12
                ' Descriptions longer than 47 characters are cut so that the name plus "-NN" fits
                ' StringLength(50). For example, a 60-character description becomes its first 47
                ' characters plus "-05" for period 5.
                If criteria.Description.Length > 47 Then
                    ' Each flag is 1 when i is a multiple of its frequency. A frequency of 3 marks
                    ' periods 3, 6, 9 and 12, and a frequency of 1 marks every period. A frequency
                    ' of 0 makes Mod throw DivideByZeroException.
                    Add(TaxPeriod.NewObject(i, _
                                            criteria.StartDate.AddMonths(i - 1), _
                                            criteria.StartDate.AddMonths(i).AddDays(-1), _
                                            String.Format("{0}-{1:D2}", criteria.Description.Substring(0, 47), i), _
                                            IIf((i Mod criteria.TaxFrequency = 0), 1, 0), _
                                            IIf((i Mod criteria.PayrollFrequency = 0), 1, 0), _
                                            IIf((i Mod criteria.WithHoldingFrequency = 0), 1, 0)))
                Else
                    Add(TaxPeriod.NewObject(i, _
                                            criteria.StartDate.AddMonths(i - 1), _
                                            criteria.StartDate.AddMonths(i).AddDays(-1), _
                                            String.Format("{0}-{1:D2}", criteria.Description, i), _
                                            IIf((i Mod criteria.TaxFrequency = 0), 1, 0), _
                                            IIf((i Mod criteria.PayrollFrequency = 0), 1, 0), _
                                            IIf((i Mod criteria.WithHoldingFrequency = 0), 1, 0)))
                End If
            Next

            ' Events are turned back on before the base Child_Create runs.
            RaiseListChangedEvents = True
            MyBase.Child_Create()
        End Sub
#End Region

#Region " Fetch by Account "

        ''' <summary>
        ''' Reads every remaining row of a reader the caller has already positioned, adding one
        ''' TaxPeriod per row.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            RaiseListChangedEvents = False
            Do While dr.Read
                Add(TaxPeriod.GetObject(dr))
            Loop
            RaiseListChangedEvents = True
        End Sub

#End Region

#End Region

    End Class
End Namespace
