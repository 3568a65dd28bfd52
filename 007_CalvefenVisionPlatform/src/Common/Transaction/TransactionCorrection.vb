Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common.Transaction

  ''' <summary>
  ''' Corrects the analysis of a posted transaction: its header analysis code, sales representative,
  ''' reference, description and notes, and through Lines the same fields of each line.
  ''' </summary>
  <Serializable()>
  Public Class TransactionCorrection
    Inherits CalvefenBusinessBase(Of TransactionCorrection)

#Region "Properties"

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.TransactionDate)
    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
    Private Shared ReadOnly _OriginalAnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OriginalAnalysisCode)
    Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
    Private Shared ReadOnly _OriginalSalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OriginalSalesRepresentative)
    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
    Private Shared ReadOnly _LinesProperty As PropertyInfo(Of TransactionLineCorrectionList) = RegisterProperty(Of TransactionLineCorrectionList)(Function(c) c.Lines)

    ''' <summary>
    ''' The id of the corrected transaction.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Public ReadOnly Property TransactionType() As TransactionType
      Get
        Return GetProperty(_TransactionTypeProperty)
      End Get
    End Property

    Public ReadOnly Property TransactionDate() As Date?
      Get
        Return GetProperty(_TransactionDateProperty)
      End Get
    End Property

    Public Property AnalysisCode() As Integer
      Get
        Return GetProperty(_AnalysisCodeProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_AnalysisCodeProperty, value)
      End Set
    End Property

    Friend ReadOnly Property OriginalAnalysisCode() As Integer
      Get
        Return GetProperty(_OriginalAnalysisCodeProperty)
      End Get
    End Property

    Public Property SalesRepresentative() As Integer
      Get
        Return GetProperty(_SalesRepresentativeProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_SalesRepresentativeProperty, value)
      End Set
    End Property

    Friend ReadOnly Property OriginalSalesRepresentative() As Integer
      Get
        Return GetProperty(_OriginalSalesRepresentativeProperty)
      End Get
    End Property

    Public Property Reference() As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_ReferenceProperty, value)
      End Set
    End Property

    Public Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_DescriptionProperty, value)
      End Set
    End Property

    Public Property Notes() As String
      Get
        Return GetProperty(_NotesProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_NotesProperty, value)
      End Set
    End Property

    Public ReadOnly Property Lines() As TransactionLineCorrectionList
      Get
        Return GetProperty(_LinesProperty)
      End Get
    End Property

    ''' <summary>
    ''' The header shows the analysis code and the sales representative only when the transaction
    ''' was posted with one on its header; the lines then keep theirs. Every other header field
    ''' is shown.
    ''' </summary>
    Public Function IsVisibleProperty(ByVal propertyName As String) As Boolean
      If propertyName.Equals(_AnalysisCodeProperty.Name) Then Return OriginalAnalysisCode <> 0
      If propertyName.Equals(_SalesRepresentativeProperty.Name) Then Return OriginalSalesRepresentative <> 0
      Return True
    End Function

#End Region

#Region "Factory Methods"

    Private Sub New()
    End Sub

    Public Overloads Shared Function GetObject(ByVal transactionType As TransactionType, ByVal transactionId As Integer) As TransactionCorrection
      Return DataPortal.Fetch(Of TransactionCorrection)(New TransactionCriteria(transactionType, transactionId))
    End Function

#End Region

#Region "Data Access"

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As TransactionCriteria)
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[cm].[getTransactionCorrection]"
          cmd.Parameters.AddWithValue("@TransactionTypeId", Convert.ToInt32(criteria.TransactionType))
          cmd.Parameters.AddWithValue("@TransactionId", criteria.TransactionId)
          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            If Not edr.Read Then Throw New Exception.DoesNotExistException(Me.GetType)
            LoadProperty(_IdProperty, criteria.TransactionId)
            LoadProperty(_TransactionTypeProperty, criteria.TransactionType)
            LoadProperty(_TransactionDateProperty, edr.GetNullableDateTime("TransactionDate"))
            LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_OriginalAnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
            LoadProperty(_OriginalSalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            ' The lines follow in the next result set.
            edr.NextResult()
            LoadProperty(_LinesProperty, TransactionLineCorrectionList.GetList(criteria.TransactionType, System.Enum.GetName(GetType(TransactionType), criteria.TransactionType), edr))
          End Using
        End Using
      End Using
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[cm].[updateTransactionCorrection]"
          cmd.Parameters.AddWithValue("@TransactionTypeId", Convert.ToInt32(TransactionType))
          cmd.Parameters.AddWithValue("@TransactionId", Id)
          cmd.Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
          cmd.Parameters.AddWithValue("@SalesRepresenativeId", SalesRepresentative)
          cmd.Parameters.AddWithValue("@Reference", Reference)
          cmd.Parameters.AddWithValue("@Description", Description)
          cmd.Parameters.AddWithValue("@Notes", Notes)
          cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
          cmd.Parameters.AddWithValue("@ApplicationKey", "<application-key>")
          cmd.ExecuteNonQuery()
        End Using
        FieldManager.UpdateChildren(Me)
      End Using
    End Sub

#End Region

    <Serializable>
    Private Class TransactionCriteria
      Inherits CriteriaBase

      Public ReadOnly Property TransactionType As TransactionType
      Public ReadOnly Property TransactionId As Integer

      Public Sub New(transactionType As TransactionType, transactionId As Integer)
        Me.TransactionType = transactionType
        Me.TransactionId = transactionId
      End Sub
    End Class

  End Class

End Namespace
