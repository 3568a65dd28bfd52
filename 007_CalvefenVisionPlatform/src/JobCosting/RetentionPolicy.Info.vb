' Defines read-only objects over the [jc].[RetentionPolicy] table. A detail object loads one full
' row by id or by code and computes how much retention to hold on a job charge. Two pairs of
' lightweight item and list classes serve as lookups. Each list reads either every row or only
' rows modified since a given date, and builds one item per reader row through FetchChild. The
' detail calculation depends on IsValid, which is set only when its fetch finds a row, and on the
' job's running totals.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting

#Region " Types "


#Region "Retention Policy Detail"
    ''' <summary>
    ''' Full retention policy row with rate and ceiling settings, used to compute retention amounts
    ''' for a job.
    ''' </summary>
    <Serializable()> _
 Public NotInheritable Class RetentionPolicyDetailInfo
        Inherits CalvefenReadOnlyBase(Of RetentionPolicyDetailInfo)


#Region "Business Properties"

        Private Shared ReadOnly _IdProperty As _
      Csla.PropertyInfo(Of Integer) = _
      RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overloads Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As _
 Csla.PropertyInfo(Of String) = _
 RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As _
     Csla.PropertyInfo(Of String) = _
     RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As _
    Csla.PropertyInfo(Of Boolean) = _
    RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsVariableCeilingProperty As _
Csla.PropertyInfo(Of Boolean) = _
RegisterProperty(Of Boolean)(Function(c) c.IsVariableCeiling)
        Public ReadOnly Property IsVariableCeiling() As Boolean
            Get
                Return GetProperty(_IsVariableCeilingProperty)
            End Get
        End Property

        Private Shared ReadOnly _CeilingTypeProperty As _
 Csla.PropertyInfo(Of Core.Enumerations.CeilingType) = _
 RegisterProperty(Of Core.Enumerations.CeilingType)(Function(c) c.CeilingType)
        Public ReadOnly Property CeilingType() As Core.Enumerations.CeilingType
            Get
                Return GetProperty(_CeilingTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CeilingProperty As _
     Csla.PropertyInfo(Of Decimal) = _
     RegisterProperty(Of Decimal)(Function(c) c.Ceiling)
        Public ReadOnly Property Ceiling() As Decimal
            Get
                Return GetProperty(_CeilingProperty)
            End Get
        End Property

        Private Shared ReadOnly _RateProperty As _
        Csla.PropertyInfo(Of Decimal) = _
        RegisterProperty(Of Decimal)(Function(c) c.Rate)
        Public ReadOnly Property Rate() As Decimal
            Get
                Return GetProperty(_RateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stays False when the fetch finds no row, so CalculateRetention returns 0 for an unknown
        ''' policy instead of working from default values.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property


#End Region

#Region "Methods"


        ''' <summary>
        ''' Returns the retention to add for this charge, not the running total. The cumulative
        ''' retention on all charges including this one is computed, capped at the ceiling, and then
        ''' the retention already held is subtracted. For example, Charge 1000, ChargeToDate 9000
        ''' and Rate 5 give 500; with a ceiling of 400 and RetentionToDate 300 the result is 100.
        ''' </summary>
        Friend Function CalculateRetention(ByVal Charge As Decimal, ByVal Job As JobDetailInfo) As Decimal

            If IsValid Then
                ' Rate is a percentage of the cumulative charge. This amount is not rounded,
                ' unlike the ceiling it is compared with.
                Dim retention As Decimal = (Charge + Job.ChargeToDate) * Rate / 100
                ' Only the Percentage and Value ceiling types cap the amount; any other ceiling
                ' type leaves the uncapped retention in place.
                If CeilingType = Enumerations.CeilingType.Percentage AndAlso retention > GetActualRetentionCeiling(Job) Then
                    retention = GetActualRetentionCeiling(Job)
                ElseIf CeilingType = Enumerations.CeilingType.Value AndAlso retention > GetActualRetentionCeiling(Job) Then
                    retention = GetActualRetentionCeiling(Job)
                End If

                ' The result can be negative when retention already held exceeds the capped
                ' cumulative amount.
                Return retention - Job.RetentionToDate
            Else

                ' A policy that was not found yields no retention.
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Computes the retention ceiling in currency terms. When IsVariableCeiling is set, the
        ''' job's own RetentionCeiling replaces the policy Ceiling. The result is rounded to the
        ''' current currency's decimals, with midpoints rounded away from zero.
        ''' </summary>
        Friend Function GetActualRetentionCeiling(ByVal Job As JobDetailInfo) As Decimal
            If CeilingType = Enumerations.CeilingType.Percentage Then
                ' Percentage ceilings are a percent of the job's total estimated charge. For
                ' example, an estimate of 20000 with a ceiling of 4 gives 800; at two decimals a
                ' raw 12.345 rounds to 12.35.
                GetActualRetentionCeiling = Decimal.Round((Job.TotalEstimateCharge * If(IsVariableCeiling, Job.RetentionCeiling, Ceiling)) / 100, UserDefaultManager.GetManager().CM.Currency.Decimals, MidpointRounding.AwayFromZero)

            ElseIf CeilingType = Enumerations.CeilingType.Value Then
                ' A Value ceiling is used as an amount directly and is only rounded to currency
                ' precision.
                Dim retentionCeiling As Decimal = If(IsVariableCeiling, Job.RetentionCeiling, Ceiling)
                GetActualRetentionCeiling = Decimal.Round(retentionCeiling, UserDefaultManager.GetManager().CM.Currency.Decimals, MidpointRounding.AwayFromZero)

            Else
                ' Other ceiling types have no ceiling amount; CalculateRetention does not compare
                ' against it in that case.
                GetActualRetentionCeiling = 0
            End If

        End Function

#End Region

#Region "Framework"
        ''' <summary>
        ''' Instances come only through the DataPortal factory methods below.
        ''' </summary>
        Private Sub New()
            'Prevent direct creation.
        End Sub

#Region "Data Access"

        ''' <summary>
        ''' Loads the policy by its RetentionPolicyId through DataPortal_Fetch.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As RetentionPolicyDetailInfo
            Return DataPortal.Fetch(Of RetentionPolicyDetailInfo)(New SingleCriteria(Of RetentionPolicyDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Resolves the code to an id and then fetches by id. An unmatched code becomes id 0, so
        ''' the returned object keeps IsValid False unless a row has that id.
        ''' </summary>
        Public Shared Function GetObject(ByVal code As String) As RetentionPolicyDetailInfo

            ' The code is passed as the @Code parameter; only the column and table names are
            ' formatted into the text.
            Dim _Id As Integer = ScalarCommand.Execute(Of Nullable(Of Integer))( _
                                        String.Format("SELECT {0} FROM {1}" & vbNewLine & _
                                                    "                                                    WHERE {2} = @Code", _
                                                    "RetentionPolicyId", "[jc].[RetentionPolicy]", "Code"), _
                                        "@Code", code).GetValueOrDefault(0)

            Return GetObject(_Id)
        End Function

        ''' <summary>
        ''' Reads the row for the criteria id on a Platform company connection and loads every
        ''' property from it.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal Criteria As SingleCriteria(Of RetentionPolicyDetailInfo, Integer))

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
                        ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = _
                                String.Format("SELECT * FROM {0} WHERE {1} = {2}", _
                                          "[jc].[RetentionPolicy]", "RetentionPolicyId", "@RetentionPolicyId")

                    cmd.Parameters.AddWithValue("@RetentionPolicyId", Criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())

                        With dr
                            ' At most one row is read. With no row, all properties keep their
                            ' defaults and _isValid stays False.
                            If .Read Then
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("RetentionPolicyId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                ' The stored CeilingTypeId is mapped to the CeilingType
                                ' enumeration, which decides the branch taken in both calculation
                                ' methods.
                                LoadProperty(_CeilingTypeProperty, .GetEnum(Of Enumerations.CeilingType)("CeilingTypeId"))
                                LoadProperty(_CeilingProperty, .GetDecimal("Ceiling"))
                                LoadProperty(_IsVariableCeilingProperty, .GetBoolean("IsVariableCeiling"))
                                LoadProperty(_RateProperty, .GetDecimal("RetentionRate"))

                            End If
                        End With
                    End Using
                End Using
            End Using

        End Sub

#End Region
#End Region
    End Class
#End Region

#Region "Retention Policy Basic Info"
    ''' <summary>
    ''' Minimal policy item with id, code, description and active flag, exposed through ILookupInfo.
    ''' </summary>
    <Serializable()> _
  Public NotInheritable Class RetentionPolicyInfo
        Inherits CalvefenReadOnlyBase(Of RetentionPolicyInfo)
        Implements ILookupInfo

#Region "Business Properties"

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String Implements ILookupInfo.Code
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String Implements ILookupInfo.Description
            Get
                Return _Description
            End Get
        End Property

        Private _active As Boolean
        Public ReadOnly Property Active() As Boolean
            Get
                Return _active
            End Get
        End Property
#End Region

#Region "Framework"

        Private Sub New()
            'prevent direct creation
        End Sub

#Region "Data Access"

        ''' <summary>
        ''' The caller must have positioned the reader on a row already; this reads the current row
        ''' and does not advance it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As RetentionPolicyInfo
            Return DataPortal.FetchChild(Of RetentionPolicyInfo)(dr)
        End Function

        ''' <summary>
        ''' Reads the four columns selected by RetentionPolicyInfoList; other columns are not
        ''' available from that query.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("RetentionPolicyId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region
#End Region

    End Class
#End Region

#Region "Retention Policy Basic Info List"
    ''' <summary>
    ''' Read-only list of RetentionPolicyInfo items, either for all policies or for those changed
    ''' since a date.
    ''' </summary>
    <Serializable()> _
Public NotInheritable Class RetentionPolicyInfoList
        Inherits CalvefenReadOnlyListBase(Of RetentionPolicyInfoList, RetentionPolicyInfo)



        Private Sub New()
            'prevent direct creation
        End Sub

#Region "Data Access"

        ''' <summary>
        ''' A fetch with no criteria passes a null date, which selects every policy.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of RetentionPolicyInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of RetentionPolicyInfoList, Nullable(Of DateTime)))
            ' The list is made writable and change notifications are muted so that Add works
            ' during loading; both are restored after the reader is done.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
                    ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4}", _
                                                    "RetentionPolicyId", _
                                                    "Code", _
                                                    "Description", _
                                                    "IsActive", _
                                                    "[jc].[RetentionPolicy]")

                    ' A date turns the call into a refresh that returns only rows whose
                    ' LastModifiedOn is at or after it.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read()
                            ' Each row of the reader becomes one child item, built from the
                            ' reader's current position.
                            Add(RetentionPolicyInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            ' Locks the list again and resumes change notifications once all rows are added.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
#End Region

#Region "Retention Policy Lookup Info"
    ''' <summary>
    ''' Policy item for IWebLookupInfo, which, unlike ILookupInfo here, also exposes Active through
    ''' the interface.
    ''' </summary>
    <Serializable()> _
Public NotInheritable Class RetentionPolicyLookupInfo
        Inherits CalvefenReadOnlyBase(Of RetentionPolicyLookupInfo)
        Implements IWebLookupInfo

#Region "Business Properties"

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer Implements IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code() As String Implements IWebLookupInfo.Code
            Get
                Return _code
            End Get
        End Property

        Private _description As String
        Public ReadOnly Property Description() As String Implements IWebLookupInfo.Description
            Get
                Return _description
            End Get
        End Property

        Private _isActive As Boolean
        Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
            Get
                Return _isActive
            End Get
        End Property

#End Region

#Region "Framework"

        Private Sub New()
            'prevent direct creation
        End Sub

#Region "Data Access"
        ''' <summary>
        ''' Builds the item from the reader's current row without moving the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As RetentionPolicyLookupInfo

            Return DataPortal.FetchChild(Of RetentionPolicyLookupInfo)(edr)

        End Function

        ''' <summary>
        ''' Expects the four columns selected by RetentionPolicyLookupInfoList.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                _Id = .GetInteger("RetentionPolicyId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _isActive = .GetBoolean("IsActive")

            End With

        End Sub

#End Region
#End Region

    End Class
#End Region

#Region "Retention Policy Lookup Info List"
    ''' <summary>
    ''' Read-only list of RetentionPolicyLookupInfo items, loaded in the same way as
    ''' RetentionPolicyInfoList.
    ''' </summary>
    <Serializable()> _
 Public NotInheritable Class RetentionPolicyLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of RetentionPolicyLookupInfoList, RetentionPolicyLookupInfo)

        Private Sub New()
            'prevent direct creation
        End Sub

#Region "Data Access"

        ''' <summary>
        ''' Passing a null date selects all policies.
        ''' </summary>
        Private Sub DataPortal_Fetch()

            DataPortal_Fetch(New SingleCriteria(Of RetentionPolicyLookupInfoList, Nullable(Of DateTime))(Nothing))

        End Sub

        ''' <summary>
        ''' Loads lookup items, optionally limited to rows changed since the criteria date.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of RetentionPolicyLookupInfoList, Nullable(Of DateTime)))

            ' Unlocks the list and mutes notifications while rows are added.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
                    ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4} ", _
                                                    "RetentionPolicyId", _
                                                    "Code", _
                                                    "Description", _
                                                    "IsActive", _
                                                    "[jc].[RetentionPolicy]")

                    ' check to see if this is a refresh call
                    If criteria.Value.HasValue = True Then
                        ' Appends a filter on LastModifiedOn so that a refresh returns only rows
                        ' changed at or after the last retrieval.
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", _
                                        "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())

                        While edr.Read()

                            ' Adds one lookup item for each row the reader returns.
                            Add(RetentionPolicyLookupInfo.GetObject(edr))

                        End While

                    End Using
                End Using
            End Using

            ' Restores the read-only state and change notifications after loading.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class
#End Region

#End Region

End Namespace
