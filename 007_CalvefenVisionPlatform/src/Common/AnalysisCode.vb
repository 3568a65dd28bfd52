' Maintains one analysis code record in [cm].[AnalysisCode], made up of a unique Code, a
' Description and four flags for whether the code is active for customers, suppliers, accounts and
' fixed assets. A new object gets its id from GetNextId and starts with all four flags True.
' Loading reads the row by id. Saving sends every field to [cm].[mergeAnalysisCode] for both
' inserts and updates, then reads back the id and modification time. Before an existing record is
' saved with any flag cleared, a private command queries [cm].[AnalysisCodeReference`, and the
' save is refused with a HasReferencesException that lists each referencing item. Adds, edits and
' deletes are written to the application log.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Common

  <Serializable()> _
  Public Class AnalysisCode
    Inherits CalvefenBusinessBase(Of AnalysisCode)
    Implements ILockableObject

#Region "Key Properties & Fields"

    ''' <summary>
    ''' Callers can only read this value; it is loaded by DataPortal_Create, by DataPortal_Fetch
    ''' and, after a save, from the merge procedure's output parameter.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) =
      RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Required, at most 25 characters, and checked for duplicates by the rule added in
    ''' AddBusinessRules.
    ''' </summary>
    Private Shared ReadOnly _CodeProperty As Csla.PropertyInfo(Of String) =
      RegisterProperty(Of String)(Function(c) c.Code)

    ''' <summary>
    ''' Gets or sets the Code value.
    ''' </summary>
    <Required(),
    StringLength(25)>
    Public Property Code As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
      Set(value As String)
        SetProperty(_CodeProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As Csla.PropertyInfo(Of String) =
      RegisterProperty(Of String)(Function(c) c.Description)

    ''' <summary>
    ''' Gets or sets the Description value.
    ''' </summary>
    <Required(),
    StringLength(50)>
    Public Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
      Set(value As String)
        SetProperty(_DescriptionProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' This flag and the three below start True on a new object; clearing any of them on an
    ''' existing record makes the next save check for references in that category.
    ''' </summary>
    Private Shared ReadOnly _CustomersActiveProperty As Csla.PropertyInfo(Of Boolean) =
      RegisterProperty(Of Boolean)(Function(c) c.CustomersActive)

    ''' <summary>
    ''' Gets or sets the CustomersActive value.
    ''' </summary>
    Public Property CustomersActive As Boolean
      Get
        Return GetProperty(_CustomersActiveProperty)
      End Get
      Set(value As Boolean)
        SetProperty(_CustomersActiveProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _SuppliersActiveProperty As Csla.PropertyInfo(Of Boolean) =
      RegisterProperty(Of Boolean)(Function(c) c.SuppliersActive)

    ''' <summary>
    ''' Gets or sets the SuppliersActive value.
    ''' </summary>
    Public Property SuppliersActive As Boolean
      Get
        Return GetProperty(_SuppliersActiveProperty)
      End Get
      Set(value As Boolean)
        SetProperty(_SuppliersActiveProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _AccountsActiveProperty As Csla.PropertyInfo(Of Boolean) =
      RegisterProperty(Of Boolean)(Function(c) c.AccountsActive)

    ''' <summary>
    ''' Gets or sets the AccountsActive value.
    ''' </summary>
    Public Property AccountsActive As Boolean
      Get
        Return GetProperty(_AccountsActiveProperty)
      End Get
      Set(value As Boolean)
        SetProperty(_AccountsActiveProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _FixedAssetsActiveProperty As Csla.PropertyInfo(Of Boolean) =
      RegisterProperty(Of Boolean)(Function(c) c.FixedAssetsActive)

    ''' <summary>
    ''' Gets or sets the FixedAssetsActive value.
    ''' </summary>
    Public Property FixedAssetsActive As Boolean
      Get
        Return GetProperty(_FixedAssetsActiveProperty)
      End Get
      Set(value As Boolean)
        SetProperty(_FixedAssetsActiveProperty, value)
      End Set
    End Property

#End Region

#Region "Business Rules"

    ''' <summary>
    ''' After the base rules, this adds a uniqueness rule for Code; its args name the Code property,
    ''' the [cm].[AnalysisCode] table, its Code column and the AnalysisCodeId key column, and the
    ''' rule is registered with priority 5.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      Dim noDuplicatePropertyArgs = New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[cm].[AnalysisCode]", "Code", "AnalysisCodeId")
      ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, noDuplicatePropertyArgs, 5)
    End Sub

#End Region

#Region "Factory Methods"

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Resolves a Code to its AnalysisCodeId with a parameterised scalar query, then loads the
    ''' record through the integer GetObject overload, so two round trips are made.
    ''' </summary>
    Public Shared Overloads Function GetObject(code As String) As AnalysisCode
      ' Get the Analysis Code identifier
      Dim Id = (ScalarCommand.Execute(Of Integer?)(
                String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                              "AnalysisCodeId",
                              "[cm].[AnalysisCode]",
                              "Code"),
                "@Code", code))

      ' A Nothing result means no row has this Code, and the method throws DoesNotExistException
      ' rather than returning Nothing.
      If Id.HasValue Then
        Return GetObject(Id.Value)
      Else
        Throw New Core.Exception.DoesNotExistException(GetType(AnalysisCode))
      End If
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Only the id and the four flags are preset here; Code and Description stay unset until the
    ''' caller fills them.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()

      LoadProperty(_IdProperty, GetNextId())
      LoadProperty(_CustomersActiveProperty, True)
      LoadProperty(_SuppliersActiveProperty, True)
      LoadProperty(_AccountsActiveProperty, True)
      LoadProperty(_FixedAssetsActiveProperty, True)

      MyBase.DataPortal_Create()

    End Sub

    ''' <summary>
    ''' Loads one row by AnalysisCodeId through LoadProperty, which bypasses the property setters,
    ''' and throws DoesNotExistException when no row matches.
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of AnalysisCode, Integer))
      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = mgr.Connection.CreateCommand()
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @AnalysisCodeId", "[cm].[AnalysisCode]", "AnalysisCodeId")
          cmd.Parameters.AddWithValue("@AnalysisCodeId", criteria.Value)

          Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
            If Not dr.Read() Then
              Throw New Core.Exception.DoesNotExistException(GetType(AnalysisCode))
            End If

            With dr
              LoadProperty(_IdProperty, .GetInteger("AnalysisCodeId"))
              LoadProperty(_CodeProperty, .GetString("Code"))
              LoadProperty(_DescriptionProperty, .GetString("Description"))
              LoadProperty(_SuppliersActiveProperty, .GetBoolean("SuppliersActive"))
              LoadProperty(_CustomersActiveProperty, .GetBoolean("CustomersActive"))
              LoadProperty(_AccountsActiveProperty, .GetBoolean("AccountsActive"))
              LoadProperty(_FixedAssetsActiveProperty, .GetBoolean("FixedAssetsActive"))

              ' The audit fields are set directly on the base-class fields because they have no
              ' setters.
              _createdBy = .GetString("CreatedBy")
              _creationDateTime = .GetDateTime("CreatedOn")

              _lastModifiedBy = .GetString("LastModifiedBy")
              _lastModifiedDateTime = .GetDateTime("LastModifiedOn")
            End With
          End Using
        End Using
      End Using

    End Sub

    ''' <summary>
    ''' Insert and update share DoInsertUpdate because the merge procedure handles both, and each
    ''' runs inside a TransactionScope.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()
      DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
      DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' Writes the Delete log entry first and then calls [cm].[deleteAnalysisCode], both under the
    ''' same TransactionScope.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete(criteria As SingleCriteria(Of AnalysisCode, Integer))
      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ' Do the regular Delete operation
        Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), Enumerations.ApplicationLogAction.Delete)

        Using cmd = mgr.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[cm].[deleteAnalysisCode]"
          cmd.Parameters.AddWithValue("@AnalysisCodeId", criteria.Value)

          cmd.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Opens the platform connection and checks references for existing records. It then runs the
    ''' merge procedure, copies its outputs into the id and audit fields, and logs the action.
    ''' </summary>
    Private Sub DoInsertUpdate()
      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        ' A new record has nothing referencing it yet, so the reference check runs only on
        ' updates.
        If Not IsNew Then
          CheckInactiveReferences()
        End If

        Using cmd = mgr.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[cm].[mergeAnalysisCode]"

          ' InputOutput lets the procedure return the id it used; for a new object the value sent
          ' is the one assigned from GetNextId in DataPortal_Create.
          Dim returnId = cmd.Parameters.AddWithValue("@AnalysisCodeId", Me.Id)
          returnId.Direction = ParameterDirection.InputOutput

          ' Sends the current local time; after execution the parameter holds whatever time the
          ' procedure returns, and that becomes the last-modified time.
          Dim returnLastModifiedOn = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
          returnLastModifiedOn.Direction = ParameterDirection.InputOutput

          With cmd.Parameters
            .AddWithValue("@Code", Me.Code)
            .AddWithValue("@Description", Me.Description)
            .AddWithValue("@CustomersActive", Me.CustomersActive)
            .AddWithValue("@SuppliersActive", Me.SuppliersActive)
            .AddWithValue("@AccountsActive", Me.AccountsActive)
            .AddWithValue("@FixedAssetsActive", Me.FixedAssetsActive)
            .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal().UserName)
            .AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
          End With

          cmd.ExecuteNonQuery()

          ' Set the identifier
          LoadProperty(_IdProperty, DirectCast(returnId.Value, Integer))

          ' Update the meta-data for the audit columns
          _lastModifiedDateTime = DirectCast(returnLastModifiedOn.Value, DateTime)

          ' The user name is taken again from the current principal, not read back from the
          ' database.
          _lastModifiedBy = Security.Principal.CurrentPrincipal().UserName

          ' During an insert IsNew is still True at this point, so the creation audit fields are
          ' copied from the last-modified values only for new records.
          If IsNew Then
            ' The below properties reference read-only properties,
            ' so cannot be set using a property setter as per usual.
            ' hence the below assignment
            _creationDateTime = _lastModifiedDateTime
            _createdBy = _lastModifiedBy
          End If

          ' Logs Add for a new record and Edit otherwise.
          Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType(), If(Me.IsNew, Enumerations.ApplicationLogAction.Add, Enumerations.ApplicationLogAction.Edit))
        End Using
      End Using
    End Sub

#End Region

#Region "Inactive Maintenance"

    ''' <summary>
    ''' Throws HasReferencesException when any cleared category still has referencing rows; when all
    ''' four flags are True the query stays empty and nothing is run.
    ''' </summary>
    Private Sub CheckInactiveReferences()
      Dim query = String.Empty

      If Not AccountsActive OrElse
         Not CustomersActive OrElse
         Not SuppliersActive OrElse
         Not FixedAssetsActive Then
        ' The table-valued function takes the id plus one bit per category; GetReferences passes
        ' the negated flags, so a bit is True for each category being made inactive.
        query = String.Format("SELECT * FROM {0}(@AnalysisCodeId, @ActiveCustomer, @ActiveSupplier, @ActiveAccount, @ActiveFixedAsset)",
                            "[cm].[AnalysisCodeReference]")
      End If

      If Not String.IsNullOrEmpty(query) Then
        Dim hasReferencesCmd = GetReferences(query)

        If hasReferencesCmd.HasReferences Then
          ' Throw the has references error message
          Throw New Core.Exception.HasReferencesException(FormatErrorMessage(hasReferencesCmd.Results))
        End If
      End If
    End Sub

    Private Function GetReferences(query As String) As HasReferencesCommand
      ' Example: with CustomersActive False and the other flags True, the command sends
      ' @ActiveCustomer = True and the other three bits False, so only customer references are
      ' sought.
      Dim hasReferencesCmd = New HasReferencesCommand(query, Me.Id, Not Me.CustomersActive, Not Me.SuppliersActive, Not Me.AccountsActive, Not Me.FixedAssetsActive)
      ' DataPortal.Execute returns the executed command, which may be a different instance, so the
      ' result is reassigned before Results is read.
      hasReferencesCmd = DataPortal.Execute(hasReferencesCmd)

      Return hasReferencesCmd
    End Function

    ''' <summary>
    ''' Builds a banner naming the inactive categories, then one line per reference. For example,
    ''' with only CustomersActive False, the list passed to ToDelimeterSeparatedString holds
    ''' "Customers" and three empty strings.
    ''' </summary>
    Private Function FormatErrorMessage(results As List(Of ReferenceRecord)) As String
      Dim sb As New System.Text.StringBuilder

      ' Write out the main error message banner
      sb.AppendLine(String.Format("Cannot mark this 'Analysis Code' record as inactive for {0} as it is referenced by the following :",
                                  New List(Of String)(New String() _
                                    {If(Me.CustomersActive, String.Empty, "Customers"),
                                    If(Me.SuppliersActive, String.Empty, "Suppliers"),
                                    If(Me.AccountsActive, String.Empty, "Accounts"),
                                    If(Me.FixedAssetsActive, String.Empty, "Fixed Assets")}
                                  ).ToDelimeterSeparatedString(", ", "and")))

      ' Each referencing row becomes a line of its GroupType followed by its Description in single
      ' quotes.
      For Each result In results
        sb.AppendLine(String.Format("{0} '{1}'", result.GroupType, result.Description))
      Next

      Return sb.ToString()
    End Function

#End Region

#Region "Nested Records"

    ''' <summary>
    ''' Carries the query, the id and four category bits through the data portal, runs the query in
    ''' DataPortal_Execute, and keeps one ReferenceRecord per returned row.
    ''' </summary>
    <Serializable()> _
    Private Class HasReferencesCommand
      Inherits CommandBase

      Sub New(query As String, Id As Integer, _
              checkCustomer As Boolean, _
              checkSupplier As Boolean, _
              checkAccount As Boolean, _
              checkFixedAsset As Boolean)

        Me._query = query
        Me._id = Id

        Me._checkCustomer = checkCustomer
        Me._checkSupplier = checkSupplier
        Me._checkAccount = checkAccount
        Me._checkFixedAsset = checkFixedAsset
      End Sub

      Private _query As String
      Private _id As Integer

      Private _checkCustomer As Boolean = False
      Private _checkSupplier As Boolean = False
      Private _checkAccount As Boolean = False
      Private _checkFixedAsset As Boolean = False

      Private _results As New List(Of ReferenceRecord)
      Public ReadOnly Property Results As List(Of ReferenceRecord)
        Get
          Return _results
        End Get
      End Property

      Public ReadOnly Property HasReferences As Boolean
        Get
          ' True when the query returned at least one row.
          Return _results.Count >= 1
        End Get
      End Property

      ''' <summary>
      ''' These parameter names must match the ones in the query text built by
      ''' CheckInactiveReferences.
      ''' </summary>
      Protected Overrides Sub DataPortal_Execute()
        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
          Using cmd = mgr.Connection.CreateCommand()
            cmd.CommandType = CommandType.Text
            cmd.CommandText = _query

            cmd.Parameters.AddWithValue("@AnalysisCodeId", _id)
            cmd.Parameters.AddWithValue("@ActiveCustomer", _checkCustomer)
            cmd.Parameters.AddWithValue("@ActiveSupplier", _checkSupplier)
            cmd.Parameters.AddWithValue("@ActiveAccount", _checkAccount)
            cmd.Parameters.AddWithValue("@ActiveFixedAsset", _checkFixedAsset)

            Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader())
              While dr.Read
                ' Each Description is trimmed of surrounding whitespace before it goes into the
                ' error message lines.
                Me.Results.Add(New ReferenceRecord(
                               groupType:=dr.GetString("GroupType"),
                               description:=dr.GetString("Description").Trim()
                               ))
              End While
            End Using
          End Using
        End Using
      End Sub

    End Class

    ''' <summary>
    ''' Holds one referencing row's group type and trimmed description for FormatErrorMessage.
    ''' </summary>
    <Serializable()> _
    Private Class ReferenceRecord
      Public ReadOnly Property GroupType As String
        Get
          Return _groupType
        End Get
      End Property
      Private _groupType As String

      Public ReadOnly Property Description As String
        Get
          Return _description
        End Get
      End Property
      Private _description As String

      Sub New(groupType As String, description As String)
        _groupType = groupType
        _description = description
      End Sub

    End Class

#End Region

#Region "ILockableObject"

    ''' <summary>
    ''' These explicit ILockableObject members forward to the public Description and Id.
    ''' </summary>
    Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
      Get
        Return Me.Description
      End Get
    End Property

    Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
      Get
        Return Me.Id
      End Get
    End Property

#End Region

  End Class

End Namespace
