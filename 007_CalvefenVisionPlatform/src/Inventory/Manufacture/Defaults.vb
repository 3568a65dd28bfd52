' Loads, validates and saves the manufacturing option settings through two classes: an editable
' Defaults object and a cached read-only DefaultInfo copy. Both fetch the single row of the
' [ic].[DefaultsExpanded] view and parse each column from text. When parsing fails they fall back
' to zero, False, or a precision of 4. Defaults writes each changed setting back by calling the
' [ic].[mergeDefault] procedure once per option key, and its rules make the manufacture and QA
' locations depend on UseWorkOrders. DefaultInfo keeps one shared instance and drops it only when
' the cache helper reports that its retrieval time is stale.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory.Manufacture
  ''' <summary>
  ''' Manufacturing Defaults Class
  ''' </summary>
  <Serializable()>
  Public Class Defaults
    Inherits CalvefenGeneralBusinessBase(Of Defaults)
    Implements ILockableObject


#Region " Business Methods "

#Region " Fields "


#End Region

#Region " Properties "

    ''' <summary>
    ''' Every property registers its own static metadata field, because GetProperty, SetProperty,
    ''' LoadProperty, FieldManager.IsFieldDirty, the rule registrations and SaveDefault all key on
    ''' these fields rather than on the property names.
    ''' </summary>
    Private Shared ReadOnly _UseWorkOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseWorkOrders)
    ''' <summary>
    ''' Gets or sets the use work orders.
    ''' </summary>
    ''' <value>The use work orders.</value>
    Public Property UseWorkOrders() As Boolean
      Get
        ' CanWriteProperty and ValidLocation both read this flag, so the two location properties
        ' can only be edited and are only validated while it is True.
        Return Me.GetProperty(_UseWorkOrdersProperty)
      End Get
      Set(ByVal value As Boolean)
        Me.SetProperty(_UseWorkOrdersProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' The value is persisted under the option key SHOW_AUTO_POSTING_SCREEN_MF as the text "True"
    ''' or "False", which is what the fetch parses back.
    ''' </summary>
    Private Shared ReadOnly _ShowAutoPostingScreenMfProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowAutoPostingScreenMf)
    ''' <summary>
    ''' Gets or sets the show auto posting screen mf.
    ''' </summary>
    ''' <value>The show auto posting screen mf.</value>
    Public Property ShowAutoPostingScreenMf() As Boolean
      Get
        Return Me.GetProperty(_ShowAutoPostingScreenMfProperty)
      End Get
      Set(ByVal value As Boolean)
        Me.SetProperty(_ShowAutoPostingScreenMfProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Holds an integer location id that becomes 0 when the stored text is empty or not numeric. It
    ''' can only be written while UseWorkOrders is True.
    ''' </summary>
    Private Shared ReadOnly _ManufactureLocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ManufactureLocation)
    ''' <summary>
    ''' Gets or sets the manufacture location.
    ''' </summary>
    ''' <value>The manufacture location.</value>
    Public Property ManufactureLocation() As Integer
      Get
        Return Me.GetProperty(_ManufactureLocationProperty)
      End Get
      Set(ByVal value As Integer)
        Me.SetProperty(_ManufactureLocationProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Like ManufactureLocation, it is gated by UseWorkOrders. ValidLocation applies only the
    ''' common location check to it, not the required check.
    ''' </summary>
    Private Shared ReadOnly _QualityAssuranceLocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.QualityAssuranceLocation)
    ''' <summary>
    ''' Gets or sets the quality assurance location.
    ''' </summary>
    ''' <value>The quality assurance location.</value>
    Public Property QualityAssuranceLocation() As Integer
      Get
        Return Me.GetProperty(_QualityAssuranceLocationProperty)
      End Get
      Set(ByVal value As Integer)
        Me.SetProperty(_QualityAssuranceLocationProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' The three auto-number properties are loaded during fetch from TransactionAutoNumber rather
    ''' than from the defaults row. SaveDefault never writes them, so they have no option key.
    ''' </summary>
    Private Shared ReadOnly _ManufactureOrderNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.ManufactureOrderNumber)
    ''' <summary>
    ''' Gets or sets the manufacture order number.
    ''' </summary>
    ''' <value>The manufacture order number.</value>
    Public Property ManufactureOrderNumber() As TransactionAutoNumber
      Get
        Return Me.GetProperty(_ManufactureOrderNumberProperty)
      End Get
      Set(ByVal value As TransactionAutoNumber)
        Me.SetProperty(_ManufactureOrderNumberProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Built from the ManufactureIssue type name together with the [ic].[ManufactureIssue] table
    ''' and its ManufactureIssueNumber column.
    ''' </summary>
    Private Shared ReadOnly _ManufactureIssueNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.ManufactureIssueNumber)
    ''' <summary>
    ''' Gets or sets the manufacture issue number.
    ''' </summary>
    ''' <value>The manufacture issue number.</value>
    Public Property ManufactureIssueNumber() As TransactionAutoNumber
      Get
        Return Me.GetProperty(_ManufactureIssueNumberProperty)
      End Get
      Set(ByVal value As TransactionAutoNumber)
        Me.SetProperty(_ManufactureIssueNumberProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Built from the ManufactureReturn type name together with the [ic].[ManufactureReturn] table
    ''' and its ManufactureReturnNumber column.
    ''' </summary>
    Private Shared ReadOnly _ManufactureReturnNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.ManufactureReturnNumber)
    ''' <summary>
    ''' Gets or sets the manufacture return number.
    ''' </summary>
    ''' <value>The manufacture return number.</value>
    Public Property ManufactureReturnNumber() As TransactionAutoNumber
      Get
        Return Me.GetProperty(_ManufactureReturnNumberProperty)
      End Get
      Set(ByVal value As TransactionAutoNumber)
        Me.SetProperty(_ManufactureReturnNumberProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Read from the ComponentQuantityPrecision column but saved under
    ''' COMPONENT_QUANTITY_PRECISION. When the stored text is not an integer, the fetch substitutes
    ''' 4, the lowest value the Range attribute allows.
    ''' </summary>
    Private Shared ReadOnly _QuantityPrecisionProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.QuantityPrecision)
    ''' <summary>
    ''' Gets or sets the quantity precision.
    ''' </summary>
    ''' <value>The quantity precision.</value>
    <Range(4, 8)>
    Public Property QuantityPrecision() As Integer
      Get
        Return Me.GetProperty(_QuantityPrecisionProperty)
      End Get
      Set(ByVal value As Integer)
        Me.SetProperty(_QuantityPrecisionProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Besides the Required attribute, this property gets the common location rule at Information
    ''' severity, so an invalid id is reported without being treated as an error.
    ''' </summary>
    Private Shared ReadOnly _DefaultCostingLocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DefaultCostingLocation)
    ''' <summary>
    ''' Gets or sets the default costing location.
    ''' </summary>
    ''' <value>The default costing location.</value>
    <Required>
    Public Property DefaultCostingLocation() As Integer
      Get
        Return Me.GetProperty(_DefaultCostingLocationProperty)
      End Get
      Set(ByVal value As Integer)
        Me.SetProperty(_DefaultCostingLocationProperty, value)
      End Set
    End Property

#End Region

#End Region

    ''' <summary>
    ''' Reads one option value straight from [ic].[Defaults] by its key, without loading or caching
    ''' a Defaults object, so the result always reflects the table at call time.
    ''' </summary>
    Public Shared Function GetSetting(Of T)(Key As String) As T
      ' Only fixed identifiers are formatted into the SQL text. The caller's key is passed as the
      ' @OptionKey parameter, and ScalarCommand handles converting the OptionValue column to T.
      Return ScalarCommand.Execute(Of T)(
        String.Format(
          "SELECT {0} " & vbCrLf &
          "                                           FROM {1} " & vbCrLf &
          "                                           WHERE {2} = @OptionKey",
          "OptionValue",
          "[ic].[Defaults]",
          "OptionKey"
        ),
        New Dictionary(Of String, Object) From {
          {"@OptionKey", Key}
        }
      )
    End Function

    ''' <summary>
    ''' Override the identifiers for this object
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
      Get
        ' There is only ever one settings record, so the identifier is the constant 1, matching
        ' ILockableObject_Id below.
        Return 1
      End Get
    End Property

#Region " Validation Rules"

    ''' <summary>
    ''' Both location properties become read-only whenever UseWorkOrders is False. Every other
    ''' property, and the location properties while the flag is True, fall through to the base class
    ''' permission check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName = _ManufactureLocationProperty.Name _
          OrElse propertyName = _QualityAssuranceLocationProperty.Name Then
        If Not Me.UseWorkOrders Then
          Return False
        End If
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Business Rules "
    ''' <summary>
    ''' Registers the licence check for UseWorkOrders, the conditional location rules, and the
    ''' dependency links that rerun the location rules whenever UseWorkOrders changes.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      With ValidationRules

#Region " Manufacture Location "
        ' The licensing rule is attached to UseWorkOrders itself, so switching work orders on is
        ' what gets checked against the manufacturing licence.
        .AddRule(AddressOf Validation.CommonRules.ManufacturingIsLicensed, _UseWorkOrdersProperty)
        ' Uses the local ValidLocation rather than the common rule, so the check is skipped
        ' entirely while UseWorkOrders is False.
        .AddRule(AddressOf ValidLocation, _ManufactureLocationProperty)
#End Region

#Region " QA Location "
        .AddRule(AddressOf ValidLocation, _QualityAssuranceLocationProperty)
#End Region


#Region " Default Costing Location "
        ' This location does not depend on UseWorkOrders, so it uses the common rule directly at
        ' Information severity.
        .AddRule(AddressOf Validation.CommonRules.ValidLocation, _DefaultCostingLocationProperty, RuleSeverity.Information)
#End Region

#Region " Dependent Properties "


        ' The UseWorkOrders property validation depends on the Manufacture and QA Locations
        ' But the Manufacture and QA Locations validation should only occur after the 
        ' UseWorkOrders property has been set, in case the user sets the UseWorkOrders to False
        ' In this case we dont want the Manufacture and QA location to be validated and ganrunt the Error badge
        .AddDependentProperty(_UseWorkOrdersProperty, _ManufactureLocationProperty)
        ' Without these two links, turning UseWorkOrders off would leave any earlier broken-rule
        ' state on the location properties until they were edited again.
        .AddDependentProperty(_UseWorkOrdersProperty, _QualityAssuranceLocationProperty)

#End Region

      End With

    End Sub

    ''' <summary>
    ''' Returns True without checking anything when UseWorkOrders is False. For example, with the
    ''' flag off and ManufactureLocation set to 0, the rule passes. With the flag on,
    ''' ManufactureLocation must pass the required check and then the common location check, while
    ''' QualityAssuranceLocation gets only the common check.
    ''' </summary>
    Private Shared Function ValidLocation(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean
      Dim valid As Boolean = True
      If target.UseWorkOrders Then
        If e.PropertyName = _ManufactureLocationProperty.Name Then
          ' The description is set before testing, so a failed required check reports this
          ' message. If the common rule runs afterwards, it may replace the description.
          e.Description = "A value is required"
          valid = New RequiredAttribute().IsValid(CallByName(target, e.PropertyName, CallType.Get))
        End If
        ' The common check runs only when the required check did not already fail, so at most one
        ' failure message comes from this rule.
        If valid Then
          valid = Validation.CommonRules.ValidLocation(target, e)
        End If
      End If

      Return valid
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Gets the object.
    ''' </summary>
    ''' <returns>A reference to the fetched <see
    ''' cref="Defaults" /> object.</returns>
    Public Shared Function GetObject() As Defaults
      ' The fetch is refused only when the user can neither edit nor access the object; either
      ' right alone is enough. The exception message always names the Edit action.
      If Not CalvefenGeneralBusinessBase(Of Defaults).CanEdit AndAlso Not CalvefenGeneralBusinessBase(Of Defaults).CanAccess Then
        Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(Defaults).Name))
      End If

      ' The object is only ever obtained by fetching the existing row, because DataPortal_Create
      ' and DataPortal_Delete both throw.
      Return DataPortal.Fetch(Of Defaults)()
    End Function


    ''' <summary>
    ''' Creates this instance.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()
      'Not Valid for this object
      Throw New NotImplementedException("Cannot create this object")
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Deletes this instance.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Private Overloads Sub DataPortal_Delete()

      'Not Valid for this object
      Throw New NotImplementedException("Cannot delete this object")

    End Sub

    ''' <summary>
    ''' Fetches the defaults.
    ''' </summary>
    Private Sub DataPortal_Fetch()
      ' Reads the expanded view, which presents the key/value defaults as a single row whose
      ' columns are named after the settings.
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0}", "[ic].[DefaultsExpanded]")

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            ' An empty view means there are no settings to load, so this throws instead of leaving
            ' the object at its defaults.
            If Not dr.Read Then
              Throw New DoesNotExistException(GetType(Defaults))
            End If

            With dr
              Dim intValue As Integer
              ' Integer.TryParse resets intValue to 0 on failure, so reusing the same variable
              ' never carries one column's value into the next. The return value is ignored on
              ' purpose, so 0 is the fallback.
              Integer.TryParse(.GetString("ManufactureLocation"), intValue)
              LoadProperty(_ManufactureLocationProperty, intValue)
              Integer.TryParse(.GetString("QualityAssuranceLocation"), intValue)
              LoadProperty(_QualityAssuranceLocationProperty, intValue)
              ' For example, stored text "6" loads 6, while an empty or non-numeric value loads 4.
              If Integer.TryParse(.GetString("ComponentQuantityPrecision"), intValue) Then
                LoadProperty(_QuantityPrecisionProperty, intValue)
              Else
                LoadProperty(_QuantityPrecisionProperty, 4)
              End If
              Dim boolValue As Boolean
              ' Boolean.TryParse accepts "True" or "False" regardless of case, which is the format
              ' SaveDefault writes. Any other text loads False.
              Boolean.TryParse(.GetString("UseWorkOrders"), boolValue)
              LoadProperty(_UseWorkOrdersProperty, boolValue)
              Boolean.TryParse(.GetString("ShowAutoPostingScreenMf"), boolValue)
              LoadProperty(_ShowAutoPostingScreenMfProperty, boolValue)
              Integer.TryParse(.GetString("DefaultCostingLocation"), intValue)
              LoadProperty(_DefaultCostingLocationProperty, intValue)

              ' Each auto-number is resolved from the transaction type name plus the table and
              ' column holding that transaction's numbers.
              LoadProperty(_ManufactureOrderNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(ManufactureOrder).Name, "[ic].[ManufactureOrder]", "ManufactureOrderNumber"))
              LoadProperty(_ManufactureIssueNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(ManufactureIssue).Name, "[ic].[ManufactureIssue]", "ManufactureIssueNumber"))
              LoadProperty(_ManufactureReturnNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(ManufactureReturn).Name, "[ic].[ManufactureReturn]", "ManufactureReturnNumber"))

            End With
          End Using
        End Using
      End Using

    End Sub

    ''' <summary>
    ''' Writes one option through the shared merge command, but only when its field is dirty or
    ''' ForceSave is True, so unchanged settings cost no database call.
    ''' </summary>
    Private Sub SaveDefault(ByRef cm As SqlCommand, OptionKey As String, optionValue As IPropertyInfo, Optional ForceSave As Boolean = False)
      If FieldManager.IsFieldDirty(optionValue) _
      Or ForceSave = True Then
        With cm
          ' The same command object is reused for every option, so the previous call's parameters
          ' must be cleared before adding new ones.
          .Parameters.Clear()
          .Parameters.AddWithValue("@OptionKey", OptionKey)
          ' Boolean values are sent as their text form "True" or "False" so the fetch can parse
          ' them back. Other types are passed as their raw property value.
          .Parameters.AddWithValue(
            "@OptionValue",
            If(optionValue.Type Is GetType(Boolean),
            ReadProperty(optionValue).ToString,
            ReadProperty(optionValue))
          )

          .ExecuteNonQuery()
        End With

      End If
    End Sub

    ''' <summary>
    ''' Updates the db.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
      ' Runs inside a TransactionScope, so all option writes and the child updates either commit
      ' together or roll back together.
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          ' The [ic].[mergeDefault] procedure is called once for each dirty option, with
          ' @OptionKey and @OptionValue supplied by SaveDefault.
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ic].[mergeDefault]"
          With cmd
            ' The option keys here are the persistence names and differ from the column names read
            ' by the fetch, for example USE_WORK_ORDERS versus UseWorkOrders.
            SaveDefault(cmd, "SHOW_AUTO_POSTING_SCREEN_MF", _ShowAutoPostingScreenMfProperty)
            SaveDefault(cmd, "USE_WORK_ORDERS", _UseWorkOrdersProperty)
            SaveDefault(cmd, "MANUFACTURE_LOCATION", _ManufactureLocationProperty)
            SaveDefault(cmd, "QUALITY_ASSURANCE_LOCATION", _QualityAssuranceLocationProperty)
            SaveDefault(cmd, "COMPONENT_QUANTITY_PRECISION", _QuantityPrecisionProperty)
            SaveDefault(cmd, "DEFAULT_COSTING_LOCATION", _DefaultCostingLocationProperty)

            ' After the option rows are written, managed child objects are saved through the field
            ' manager within the same transaction.
            FieldManager.UpdateChildren()
          End With

        End Using
      End Using

    End Sub

#End Region

#Region " ILockableObject "
    ''' <summary>
    ''' Get the description of the tombstone
    ''' </summary>
    ReadOnly Property Description() As String Implements ILockableObject.Description
      Get
        ' Fixed text that identifies this single settings record to the locking interface.
        Return "Manufacturing Defaults"
      End Get
    End Property

    ''' <summary>
    ''' Get the id of the object
    ''' </summary>
    Private ReadOnly Property ILockableObject_Id() As Integer Implements ILockableObject.Id
      Get
        ' Kept equal to the public Id, so locking and identity both refer to the same single
        ' record, 1.
        Return 1
      End Get
    End Property
#End Region

  End Class

  ''' <summary>
  ''' Represents a cacheable read only Defaults business object
  ''' </summary>
  <Serializable()>
  Public Class DefaultInfo
    Inherits ReadOnlyBase(Of DefaultInfo)

#Region " Private Members "
    ''' <summary>
    ''' Shared across every caller, so all code reading DefaultInfo sees the same instance until
    ''' InvalidateCache clears it.
    ''' </summary>
    Private Shared cachedObject As DefaultInfo = Nothing
    ''' <summary>
    ''' Starts at construction time but is overwritten by the RetrieveDate column during fetch. That
    ''' stored value is what the cache helper compares against.
    ''' </summary>
    Private _retrievedOn As DateTime = DateTime.Now
#End Region

#Region " Properties "

    Private Shared ReadOnly _UseWorkOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseWorkOrders)
    ''' <summary>
    ''' Gets the use work orders.
    ''' </summary>
    ''' <value>The use work orders.</value>
    Public ReadOnly Property UseWorkOrders() As Boolean
      Get
        Return Me.GetProperty(_UseWorkOrdersProperty)
      End Get
    End Property

    Private Shared ReadOnly _ShowAutoPostingScreenMfProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowAutoPostingScreenMf)
    ''' <summary>
    ''' Gets the show auto posting screen mf.
    ''' </summary>
    ''' <value>The show auto posting screen mf.</value>
    Public ReadOnly Property ShowAutoPostingScreenMf() As Boolean
      Get
        Return Me.GetProperty(_ShowAutoPostingScreenMfProperty)
      End Get
    End Property

    Private Shared ReadOnly _ManufactureLocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ManufactureLocation)
    ''' <summary>
    ''' Gets the manufacture location.
    ''' </summary>
    ''' <value>The manufacture location.</value>
    Public ReadOnly Property ManufactureLocation() As Integer
      Get
        Return Me.GetProperty(_ManufactureLocationProperty)
      End Get
    End Property

    Private Shared ReadOnly _QualityAssuranceLocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.QualityAssuranceLocation)
    ''' <summary>
    ''' Gets the quality assurance location.
    ''' </summary>
    ''' <value>The quality assurance location.</value>
    Public ReadOnly Property QualityAssuranceLocation() As Integer
      Get
        Return Me.GetProperty(_QualityAssuranceLocationProperty)
      End Get
    End Property

    Private Shared ReadOnly _QuantityPrecisionProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.QuantityPrecision)
    ''' <summary>
    ''' Gets the quantity precision.
    ''' </summary>
    ''' <value>The quantity precision.</value>
    Public ReadOnly Property QuantityPrecision() As Integer
      Get
        Return Me.GetProperty(_QuantityPrecisionProperty)
      End Get
    End Property

    Private Shared ReadOnly _DefaultCostingLocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DefaultCostingLocation)
    ''' <summary>
    ''' Gets the default costing location.
    ''' </summary>
    ''' <value>The default costing location.</value>
    Public ReadOnly Property DefaultCostingLocation() As Integer
      Get
        Return Me.GetProperty(_DefaultCostingLocationProperty)
      End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Gets a cached copy of the Defaults object.
    ''' </summary>
    ''' <returns>A reference to the fetched Defaults object.</returns>
    Friend Shared Function GetCachedObject() As DefaultInfo
      ' Fetches lazily, on the first call or after invalidation, and otherwise returns the shared
      ' instance unchanged.
      If cachedObject Is Nothing Then
        cachedObject = DataPortal.Fetch(Of DefaultInfo)()
      End If
      Return cachedObject
    End Function

    ''' <summary>
    ''' Gets the Defaults object.
    ''' </summary>
    ''' <returns>A reference to the fetched <see cref="Defaults" /> object.</returns>
    Friend Shared Function GetObject() As DefaultInfo
      ' Checks staleness before returning, so the result is refetched only when the cache helper
      ' requires a refresh. Otherwise the existing cached instance is returned.
      InvalidateCache()
      Return GetCachedObject()
    End Function

    ''' <summary>
    ''' Invalidates the cache.
    ''' </summary>
    Friend Shared Sub InvalidateCache(Optional Force As Boolean = False)
      ' Clears the cache only when an instance exists and the helper, under the key
      ' "ManufactureDefaults", reports that its retrieval time requires a refresh.
      If cachedObject IsNot Nothing AndAlso CacheHelper.RefreshRequired("ManufactureDefaults", cachedObject._retrievedOn) Then
        cachedObject = Nothing
      End If

    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Fetches the defaults.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch()

      ' Reads the same view as Defaults, but it also needs the RetrieveDate column for cache
      ' timing, and it does not load the auto-number settings.
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0}", "[ic].[DefaultsExpanded]")

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            If Not dr.Read Then
              ' Like the editable object, this throws when the view returns no row rather than
              ' caching an empty instance.
              Throw New DoesNotExistException(Me.GetType())
            End If

            With dr
              Dim intValue As Integer
              Dim boolValue As Boolean
              ' Stored manufacturing values are used only when the licence grants manufacturing.
              ' Otherwise fixed defaults are loaded whatever the table holds.
              If LicenseRights.ModuleRights.HasManufacturing Then
                Integer.TryParse(.GetString("ManufactureLocation"), intValue)
                LoadProperty(_ManufactureLocationProperty, intValue)
                Integer.TryParse(.GetString("QualityAssuranceLocation"), intValue)
                LoadProperty(_QualityAssuranceLocationProperty, intValue)
                If Integer.TryParse(.GetString("ComponentQuantityPrecision"), intValue) Then
                  LoadProperty(_QuantityPrecisionProperty, intValue)
                Else
                  LoadProperty(_QuantityPrecisionProperty, 4)
                End If
                Boolean.TryParse(.GetString("UseWorkOrders"), boolValue)
                LoadProperty(_UseWorkOrdersProperty, boolValue)

              Else
                ' Without the licence, callers see work orders off, both locations as 0 and a
                ' precision of 4.
                LoadProperty(_ManufactureLocationProperty, 0)
                LoadProperty(_QualityAssuranceLocationProperty, 0)
                LoadProperty(_QuantityPrecisionProperty, 4)
                LoadProperty(_UseWorkOrdersProperty, False)

              End If
              ' These two settings are loaded whether or not manufacturing is licensed. The reused
              ' boolValue and intValue are reset by TryParse, so an unparsable column yields False
              ' or 0.
              Boolean.TryParse(.GetString("ShowAutoPostingScreenMf"), boolValue)
              LoadProperty(_ShowAutoPostingScreenMfProperty, boolValue)
              Integer.TryParse(.GetString("DefaultCostingLocation"), intValue)
              LoadProperty(_DefaultCostingLocationProperty, intValue)

              ' The time is taken from the database row rather than the local clock, so staleness
              ' is judged against the value the view reports.
              _retrievedOn = .GetDateTime("RetrieveDate")

            End With
          End Using
        End Using
      End Using

    End Sub

#End Region

  End Class

End Namespace
