' Loads one general-ledger account as a read-only CSLA object, either by numeric ID through the
' data portal or by account code. A code is first turned into an ID with a scalar query, and the
' account is then fetched by that ID in the same way. DataPortal_Fetch reads a single row of
' [gl].[AccountExpanded] into registered managed properties and keeps the account type, sort code
' and analysis code IDs in plain fields. The AccountType, SortCode and AnalysisCode accessors use
' those IDs to fetch their detail objects on first read, so the fetch must run before they are
' used. IsValid reports whether the row was found.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core

Namespace GeneralLedger

	''' <summary>
	''' Read-only object representing the details 
	''' of an account.
	''' </summary>
	<Serializable()> _
	Public NotInheritable Class AccountDetailInfo
		Inherits CalvefenReadOnlyBase(Of AccountDetailInfo)

#Region "Attributes"

		''' <summary>
		''' Each managed property is registered once for the type, and the lambda names its public
		''' accessor; values are set only through LoadProperty during the fetch, never through a
		''' setter.
		''' </summary>
		Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

		Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

		Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

		''' <summary>
		''' Holds the AccountTypeId column from the fetch until AccountType is first read; it lives
		''' outside the field manager because only the loaded detail object is a managed property.
		''' </summary>
		Private _AccountTypeId As Integer
		Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of AccountTypeDetailInfo) = RegisterProperty(Of AccountTypeDetailInfo)(Function(c) c.AccountType)


		Private Shared ReadOnly _AlternativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AlternativeCode)

		Private Shared ReadOnly _TaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCodeId)

		Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)

		Private Shared ReadOnly _AllowJournalProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJournal)

		Private Shared ReadOnly _AllowAutoPostingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowAutoPosting)

		Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)

		Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)

		Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)

		Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowService)

    ''' <summary>
    ''' Like _AccountTypeId, these IDs are captured during the fetch so that SortCode and
    ''' AnalysisCode can load their detail objects on demand.
    ''' </summary>
    Private _SortCodeId As Integer
    Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of SortCodeDetailInfo) = RegisterProperty(Of SortCodeDetailInfo)(Function(c) c.SortCode)

    Private _AnalysisCodeId As Integer
    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of AnalysisCodeDetailInfo) = RegisterProperty(Of AnalysisCodeDetailInfo)(Function(c) c.AnalysisCode)

    ''' <summary>
    ''' Starts False and becomes True only when the fetch reads a row, so an unknown ID yields an
    ''' object whose properties hold defaults and whose IsValid is False.
    ''' </summary>
    Private _isValid As Boolean = False

#End Region

#Region "Accessors"

		Public Overrides ReadOnly Property Id() As Integer
			Get
				Return GetProperty(_IdProperty)
			End Get
		End Property

		Public ReadOnly Property Code() As String
			Get
				Return GetProperty(_CodeProperty)
			End Get
		End Property

		Public ReadOnly Property Description() As String
			Get
				Return GetProperty(_DescriptionProperty)
			End Get
		End Property

		Public ReadOnly Property AccountType() As AccountTypeDetailInfo
			Get
				' FieldExists is False until the first read, so the detail object is fetched once
				' with the stored ID, and later reads return the loaded value without another
				' fetch.
				If Not FieldManager.FieldExists(_AccountTypeProperty) Then
					LoadProperty(_AccountTypeProperty, AccountTypeDetailInfo.GetObject(Me._AccountTypeId))
				End If
				Return GetProperty(_AccountTypeProperty)
			End Get
		End Property

		Public ReadOnly Property AlternativeCode() As String
			Get
				Return GetProperty(_AlternativeCodeProperty)
			End Get
		End Property

		Public ReadOnly Property TaxCodeId() As Integer
			Get
				Return GetProperty(_TaxCodeIdProperty)
			End Get
		End Property

		Public ReadOnly Property IsActive() As Boolean
			Get
				Return GetProperty(_ActiveProperty)
			End Get
		End Property

		Public ReadOnly Property AllowJournal() As Boolean
			Get
				Return GetProperty(_AllowJournalProperty)
			End Get
		End Property

		Public ReadOnly Property AllowAutoPosting() As Boolean
			Get
				Return GetProperty(_AllowAutoPostingProperty)
			End Get
		End Property

		Public ReadOnly Property AllowSales() As Boolean
			Get
				Return GetProperty(_AllowSalesProperty)
			End Get
		End Property

		Public ReadOnly Property AllowPurchases() As Boolean
			Get
				Return GetProperty(_AllowPurchasesProperty)
			End Get
		End Property

		Public ReadOnly Property AllowJobs() As Boolean
			Get
				Return GetProperty(_AllowJobsProperty)
			End Get
		End Property

		Public ReadOnly Property AllowService() As Boolean
			Get
				Return GetProperty(_AllowServiceProperty)
			End Get
		End Property

		Public ReadOnly Property SortCode() As SortCodeDetailInfo
			Get
				If Not FieldManager.FieldExists(_SortCodeProperty) Then
					LoadProperty(_SortCodeProperty, SortCodeDetailInfo.GetObject(Me._SortCodeId))
				End If
				Return GetProperty(_SortCodeProperty)
			End Get
		End Property

    Public ReadOnly Property AnalysisCode() As AnalysisCodeDetailInfo
      Get
        If Not FieldManager.FieldExists(_AnalysisCodeProperty) Then
          LoadProperty(_AnalysisCodeProperty, AnalysisCodeDetailInfo.GetObject(Me._AnalysisCodeId))
        End If
        Return GetProperty(_AnalysisCodeProperty)
      End Get
    End Property

    Public ReadOnly Property IsValid() As Boolean
      Get
        Return Me._isValid
      End Get
    End Property

#End Region


#Region "Constructors"

    ''' <summary>
    ''' Private, so instances come only from the factory methods through the data portal.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Factory method. Gets a read-only <see cref="AccountDetailInfo"/> object based on the given ID.
    ''' </summary>
    ''' <param name="Id">The ID of the <see cref="AccountDetailInfo"/> to fetch.</param>
    Public Shared Function GetObject(ByVal Id As Integer) As AccountDetailInfo
      ' The data portal creates the instance and routes this SingleCriteria to the matching
      ' DataPortal_Fetch overload below.
      Return DataPortal.Fetch(Of AccountDetailInfo)(New SingleCriteria(Of AccountDetailInfo, Integer)(Id))
    End Function

    ''' <summary>
    ''' Factory method. Gets a read-only <see cref="AccountDetailInfo"/> object based on the given code.
    ''' </summary>
    ''' <param name="code">The code of the account to fetch.</param>
    Public Shared Function GetObject(ByVal code As String) As AccountDetailInfo
      ' Table and column names are fixed literals formatted into the text, while the code itself
      ' is passed as the @Code parameter.
      Dim query As String = String.Format("SELECT {1} FROM {0}
                                                    WHERE {2} = @Code", "[gl].[AccountExpanded]", "AccountId", "AccountCode")

      ' When no account has the code, the scalar comes back as Nothing and GetValueOrDefault turns
      ' it into 0. The ID fetch then runs for 0, so an unmatched code "9999" becomes GetObject(0).
      Dim AccountId As Integer = Core.Data.ScalarCommand.Execute(Of Nullable(Of Integer))(query, "@Code", code).GetValueOrDefault(0)
      Return GetObject(AccountId)
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Loads a <see cref="AccountDetailInfo" /> object from the database, based on the given criteria.
    ''' </summary>
    ''' <param name="criteria">The ID of the account to fetch.</param>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AccountDetailInfo, Integer))
      ' The connection comes from the platform connection manager and is released when this outer
      ' Using ends, after the reader and the command are disposed.
      Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @AccountId", "[gl].[AccountExpanded]", "AccountId")
          cmd.Parameters.AddWithValue("@AccountId", criteria.Value)
          Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            With dr
              ' At most one row is read; if none returns, every field keeps its default and
              ' _isValid stays False.
              If .Read Then
                Me._isValid = True
                ' The three child IDs are stored before the managed properties so the lazy
                ' accessors can use them; their detail objects are not fetched here.
                Me._AccountTypeId = .GetInteger("AccountTypeId")
                Me._SortCodeId = .GetInteger("SortCodeId")
                Me._AnalysisCodeId = .GetInteger("AnalysisCodeId")
                LoadProperty(_IdProperty, .GetInteger("AccountId"))
                LoadProperty(_CodeProperty, .GetString("AccountCode"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_AllowAutoPostingProperty, .GetBoolean("AllowAutoPosting"))
                LoadProperty(_AllowJournalProperty, .GetBoolean("AllowJournal"))
                LoadProperty(_AllowSalesProperty, .GetBoolean("AllowSales"))
                LoadProperty(_AllowPurchasesProperty, .GetBoolean("AllowPurchases"))
                LoadProperty(_AllowJobsProperty, .GetBoolean("AllowJobs"))
                LoadProperty(_AllowServiceProperty, .GetBoolean("AllowService"))
                LoadProperty(_AlternativeCodeProperty, .GetString("AlternativeCode"))
                LoadProperty(_TaxCodeIdProperty, .GetInteger("TaxCodeId"))
              End If
            End With
          End Using
        End Using
      End Using
    End Sub

#End Region

  End Class
End Namespace
