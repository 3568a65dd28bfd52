' Loads one account type by id, joined with its base account type, from the platform database and
' exposes the row as read-only properties. GetObject wraps the id in a SingleCriteria and calls
' DataPortal.Fetch, which invokes the private DataPortal_Fetch. That method runs a parameterised
' query and, if a row comes back, loads every registered property and sets _isValid. If no row
' matches, every property stays at its default and IsValid stays False, so callers should check
' IsValid before trusting the values.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager

Namespace GeneralLedger

    <Serializable()>
    Public NotInheritable Class AccountTypeDetailInfo
        Inherits Core.CalvefenReadOnlyBase(Of AccountTypeDetailInfo)

#Region " Control data "

        ''' <summary>
        ''' The registered properties get their values only through LoadProperty in
        ''' DataPortal_Fetch, which is why the public getters have no setters.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the AccountType table's Name column.
        ''' </summary>
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        Public ReadOnly Property IsActive As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from IsProfitAndLoss on the joined base account type row, not from the account
        ''' type row itself.
        ''' </summary>
        Private Shared ReadOnly _IsProfitAndLossAccountProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsProfitAndLossAccount)
        Public ReadOnly Property IsProfitAndLossAccount As Boolean
            Get
                Return GetProperty(_IsProfitAndLossAccountProperty)
            End Get
        End Property

        ''' <summary>
        ''' IsActive, IsBank and IsBase come straight from the AccountType row.
        ''' </summary>
        Private Shared ReadOnly _IsBankProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsBank)
        Public ReadOnly Property IsBank As Boolean
            Get
                Return GetProperty(_IsBankProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsBaseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsBase)
        Public ReadOnly Property IsBase As Boolean
            Get
                Return GetProperty(_IsBaseProperty)
            End Get
        End Property

#End Region

#Region " Calulated Properties "

        ''' <summary>
        ''' True only when Id equals 8. After an unmatched fetch Id is 0, so this is False.
        ''' </summary>
        Public ReadOnly Property IsCreditCard As Boolean
            Get
                Return Me.Id = 8
            End Get
        End Property

        ''' <summary>
        ''' A plain field rather than a registered property; it becomes True only when the fetch
        ''' reads a row.
        ''' </summary>
        Private _isValid As Boolean = False

        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

#End Region

#Region " Synchronous Factories "

        ''' <summary>
        ''' The private constructor means instances come only from GetObject through the data
        ''' portal.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' For example, GetObject(5) returns an object for account type 5. If no such row exists,
        ''' it returns an object with IsValid False rather than Nothing.
        ''' </summary>
        Public Shared Function GetObject(Id As Integer) As AccountTypeDetailInfo
            Return DataPortal.Fetch(Of AccountTypeDetailInfo)(New SingleCriteria(Of AccountTypeDetailInfo, Integer)(Id))
        End Function

#End Region

#Region " Data Access  "

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of AccountTypeDetailInfo, Integer))
            ' The Using blocks dispose the connection manager, the command and the reader once the
            ' single read finishes.
            Using cm = GetCompanyManager(ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' String.Format inserts only fixed column and table names. {0} appears in both
                    ' the select list and the WHERE clause, and the join matches BaseAccountTypeId
                    ' on both tables. The id itself is passed as the @AccountTypeId parameter, not
                    ' as text.
                    cmd.CommandText = _
                        String.Format("SELECT AT.{0}, AT.{1}, AT.{2}, AT.{3}, AT.{4}, BAT.{5} " + _
                        "FROM {6} AT " + _
                            "INNER JOIN {7} BAT ON BAT.{8} = AT.{9} " + _
                        "WHERE AT.{0} = @AccountTypeId", _
                        "AccountTypeId", _
                        "Name", _
                        "IsActive", _
                        "IsBank", _
                        "IsBase", _
                        "IsProfitAndLoss", _
                        "[gl].[AccountType]", _
                        "[gl].[BaseAccountType]", _
                        "BaseAccountTypeId", _
                        "BaseAccountTypeId")
                    cmd.Parameters.AddWithValue("@AccountTypeId", criteria.Value)


                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        With dr
                            ' Only the first returned row is read; any further rows are ignored.
                            If .Read Then
                                _isValid = True
                                LoadProperty(_IdProperty, dr.GetInteger("AccountTypeId"))
                                LoadProperty(_DescriptionProperty, dr.GetString("Name"))
                                LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_IsProfitAndLossAccountProperty, .GetBoolean("IsProfitAndLoss"))
                                LoadProperty(_IsBankProperty, .GetBoolean("IsBank"))
                                LoadProperty(_IsBaseProperty, .GetBoolean("IsBase"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
