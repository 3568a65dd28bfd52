' Defines an editable inventory unit of measure and a read-only lookup copy of it, both loaded
' from the [ic].[UnitOfMeasure] table. The editable class reads its row and two usage flags in
' DataPortal_Fetch. CanWriteProperty and the validation rules use those flags and the stored
' original base unit to decide which fields may change. Saves go through one merge stored
' procedure inside a transaction scope. A private command checks whether a proposed base unit is
' allowed in the hierarchy. The lookup class can be filled from a reader the caller supplies or
' fetched alone by id.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory
    ''' <summary>
    ''' Editable unit of measure that can point at a base unit through BaseUnitOfMeasure. Its
    ''' NumberOfUnits is kept to a precision that depends on that base unit.
    ''' </summary>
    <Serializable()> _
    Public Class UnitOfMeasure
        Inherits CalvefenBusinessBase(Of UnitOfMeasure)
        Implements ILockableObject

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _NumberOfUnitsProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.NumberOfUnits)
        ''' <summary>
        ''' Plain field, not a registered property, so it never marks the object dirty. Only
        ''' DataPortal_Fetch assigns it, so it stays 0 on new objects; the base-unit rules compare
        ''' against it to see whether the parent changed.
        ''' </summary>
        Private _originalBaseUnitOfMeasureId As Integer = 0
        Private Shared ReadOnly _BaseUnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BaseUnitOfMeasure)
        Private Shared ReadOnly _SystemRecordProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SystemRecord)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        ''' <summary>
        ''' Usage flags are filled only in DataPortal_Fetch. They are private and read-only, and
        ''' they exist so CanWriteProperty and the rules can lock fields that existing data depends
        ''' on.
        ''' </summary>
        Private Shared ReadOnly _UnitOfMeasureUsedOnTransactionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UnitOfMeasureUsedOnTransaction)
        Private Shared ReadOnly _UnitOfMeasureUsedAsBaseForProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UnitOfMeasureUsedAsBaseForProduct)
        ''' <summary>
        ''' Holds the detail of the current base unit. The BaseUnitOfMeasureDetailInfo getter loads
        ''' it lazily and reloads it when the base id changes.
        ''' </summary>
        Private Shared ReadOnly _BaseUnitOfMeasureDetailInfoProperty As PropertyInfo(Of UnitOfMeasureDetailInfo) = RegisterProperty(Of UnitOfMeasureDetailInfo)(Function(c) c.BaseUnitOfMeasureDetailInfo)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        <Required()> _
        <StringLength(25)> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        <Required()> _
        <StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The range only rejects the value when rules run. The setter first rounds it to
        ''' NumberofUnitsPrecision places.
        ''' </summary>
        <Range(0.0001, 9999999999.9999, ErrorMessage:="Value must be positive")> _
        Public Property NumberOfUnits() As Decimal
            Get
                Return GetProperty(_NumberOfUnitsProperty)
            End Get
            Set(value As Decimal)
                ' AwayFromZero rounding: with precision 4, 1.23456 is stored as 1.2346; with
                ' precision 0, 2.5 is stored as 3.
                SetProperty(_NumberOfUnitsProperty, System.Math.Round(value, Me.NumberofUnitsPrecision, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public Property BaseUnitOfMeasure() As Integer
            Get
                Return GetProperty(_BaseUnitOfMeasureProperty)
            End Get
            Set(value As Integer)
                SetProperty(_BaseUnitOfMeasureProperty, value)
            End Set
        End Property

        Public ReadOnly Property SystemRecord() As Boolean
            Get
                Return GetProperty(_SystemRecordProperty)
            End Get
        End Property

        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        Private ReadOnly Property UnitOfMeasureUsedOnTransaction() As Boolean
            Get
                Return GetProperty(_UnitOfMeasureUsedOnTransactionProperty)
            End Get
        End Property

        Private ReadOnly Property UnitOfMeasureUsedAsBaseForProduct() As Boolean
            Get
                Return GetProperty(_UnitOfMeasureUsedAsBaseForProductProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gives 0 decimal places when the loaded base-unit detail reports IsValid False, and 4
        ''' otherwise. Because it reads BaseUnitOfMeasureDetailInfo, it can trigger a fetch of the
        ''' base unit on each call after the base changes.
        ''' </summary>
        Public ReadOnly Property NumberofUnitsPrecision() As Integer
            Get
                If BaseUnitOfMeasureDetailInfo.IsValid = False Then
                    Return 0
                End If
                Return 4
            End Get
        End Property

        Private ReadOnly Property BaseUnitOfMeasureDetailInfo() As UnitOfMeasureDetailInfo
            Get
                ' Reloads when nothing is cached yet or when the cached detail's Id no longer
                ' matches BaseUnitOfMeasure. Changing the base from 3 to 5 therefore fetches
                ' detail 5 the next time this is read.
                If FieldManager.FieldExists(_BaseUnitOfMeasureDetailInfoProperty) = False OrElse _
                    ReadProperty(_BaseUnitOfMeasureDetailInfoProperty).Id <> Me.BaseUnitOfMeasure Then
                    LoadProperty(_BaseUnitOfMeasureDetailInfoProperty, UnitOfMeasureDetailInfo.GetObject(Me.BaseUnitOfMeasure))
                End If
                Return GetProperty(_BaseUnitOfMeasureDetailInfoProperty)
            End Get
        End Property


        ''' <summary>
        ''' Per-field write check. A system record is fully read-only whatever the field. Every
        ''' field not named here defers to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If ReadProperty(_SystemRecordProperty) = True Then
                Return False
            ElseIf propertyName.Equals(_BaseUnitOfMeasureProperty.Name) Then
                ' The base unit is locked once the unit appears on a transaction or is a default
                ' unit on a product or structured product; both flags come from DataPortal_Fetch.
                Return Not Me.UnitOfMeasureUsedOnTransaction AndAlso Not UnitOfMeasureUsedAsBaseForProduct
            ElseIf propertyName.Equals(_NumberOfUnitsProperty.Name) Then
                ' NumberOfUnits only means something relative to a base unit, so it is writable
                ' only when a base is set (non-zero) and the unit has no transactions.
                Return Me.BaseUnitOfMeasure <> 0 AndAlso Not Me.UnitOfMeasureUsedOnTransaction
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' Rules run when their property changes. Two base-unit rules share
        ''' _BaseUnitOfMeasureProperty, the duplicate check is tied to Code, and the tracked-product
        ''' check is tied to NumberOfUnits.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of UnitOfMeasure)(AddressOf ValidParentUnitOfMeasure, _BaseUnitOfMeasureProperty)
            ValidationRules.AddRule(Of UnitOfMeasure)(AddressOf ParentUnitOfMeasureInUse, _BaseUnitOfMeasureProperty)
            ' Arguments give the table, the column to compare (Code) and the key column
            ' (UnitOfMeasureId), so the record being edited is not counted as its own duplicate.
            ValidationRules.AddRule(Of UnitOfMeasure, NoDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicatesAllowed, _
                                                            New NoDuplicatesAllowedArgs(_CodeProperty, "[ic].[UnitOfMeasure]", "Code", "UnitOfMeasureId", Nothing))
            ValidationRules.AddRule(Of UnitOfMeasure)(AddressOf CheckProductAttached, _NumberOfUnitsProperty)
        End Sub

        ''' <summary>
        ''' Fractional quantities are refused when the unit is linked to a serial-tracked product
        ''' that can be sold or purchased in this unit.
        ''' </summary>
        Private Shared Function CheckProductAttached(target As UnitOfMeasure, e As Csla.Validation.RuleArgs) As Boolean
            ' Whole numbers pass without a database call. For 2, ceiling and floor are both 2; for
            ' 2.5, ceiling is 3 and floor is 2, so the query runs.
            If (Decimal.Ceiling(target.NumberOfUnits) = Decimal.Floor(target.NumberOfUnits)) Then
                Return True
            End If
            ' Looks for any product row with IsSerialTracked = 1 linked to this unit id where the
            ' link has CanSell or CanPurchase set. The WHERE on PU columns keeps only rows where
            ' the join matched.
            If (ScalarCommand.RecordExists(String.Format("SELECT NULL 
                                      FROM  {0} P
                                        LEFT OUTER JOIN {1} PU 
																					ON P.{2} = PU.{3} 
																			WHERE PU.{4} = {5}  
																			AND (P.{6} = 1)
																			AND (PU.{7}  = 1
																			OR PU.{8}  = 1)",
                                                 "[ic].[Product]",
                                                 "[ic].[ProductUnitOfMeasure]",
                                                 "ProductId",
                                                 "ProductId",
                                                 "UnitOfMeasureId",
                                                 target.Id,
                                                 "IsSerialTracked",
                                                 "CanSell",
                                                 "CanPurchase"))) Then
                e.Description = "Unit of measure is linked to tracked product(s) please enter whole numbers only."
                Return False
            End If


            Return True
        End Function

        ''' <summary>
        ''' Guards against re-parenting an already saved unit whose product links would be affected.
        ''' </summary>
        Private Shared Function ParentUnitOfMeasureInUse(target As UnitOfMeasure, _
                                                 e As Csla.Validation.RuleArgs) As Boolean

            ' Fires only for saved records whose base unit differs from the fetched one, and only
            ' when there was a base before. A new unit, or one moving away from 0, skips the
            ' check.
            If Not target.IsNew _
                AndAlso target._originalBaseUnitOfMeasureId <> target.BaseUnitOfMeasure _
                AndAlso target._originalBaseUnitOfMeasureId <> 0 Then

                ' Counts product links for this unit's own id. One or more links blocks the
                ' change.
                If (ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT({0}) 
                                                                                                 FROM  {1} 
                                                                                                 WHERE {2} = {3}",
                                                             "ProductId",
                                                             "[ic].[ProductUnitOfMeasure]",
                                                             "UnitOfMeasureId",
                                                            target.Id))) > 0 Then

                    e.Description = "The original base unit is in use by at least one inventory product and cannot be changed here."
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Checks the proposed base against the hierarchy on the data portal. A base of 0 (no
        ''' parent) always passes.
        ''' </summary>
        Private Shared Function ValidParentUnitOfMeasure(target As UnitOfMeasure, _
                                                     e As Csla.Validation.RuleArgs) As Boolean

            ' The original base is passed along with the new one so the database function can
            ' judge the hierarchy as it stands before this edit.
            If target.BaseUnitOfMeasure > 0 _
                AndAlso Not UnitOfMeasureHierarchyCommand.IsUnitOfMeasureValid(target.Id, target._originalBaseUnitOfMeasureId, target.BaseUnitOfMeasure) Then

                e.Description = "This unit of measure cannot be a associated with the selected parent"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Private so instances come only through the data portal factory paths.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Resolves a code to an id, then loads the full object by id. A missing code raises
        ''' DoesNotExistException instead of returning Nothing.
        ''' </summary>
        Public Shared Function GetObject(code As String) As UnitOfMeasure
            ' A null code becomes an empty string. Single quotes are doubled so the code embeds as
            ' an N'...' literal; for example O'Brien becomes O''Brien. The Integer? result has no
            ' value when no row matches.
            Dim unitOfMeasureId = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = N'{3}'", _
                                      "UnitOfMeasureId", "[ic].[UnitOfMeasure]", _
                                   "Code", If(code, String.Empty).Replace("'", "''")))
            If unitOfMeasureId.HasValue Then
                Return CalvefenGeneralBusinessBase(Of UnitOfMeasure).GetObject(unitOfMeasureId.Value)
            Else
                Throw New DoesNotExistException(GetType(UnitOfMeasure))
            End If
        End Function

        ''' <summary>
        ''' New records get an id up front and default to 1 unit, active, and not a system record.
        ''' The base call runs last so it can build on these values.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, Me.GetNextId())
            LoadProperty(_NumberOfUnitsProperty, 1D)
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_SystemRecordProperty, False)
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads one row by id, records the original base unit, and then computes the usage flags
        ''' that CanWriteProperty and the rules depend on.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of UnitOfMeasure, Integer))
            Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = mgr.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                                               "[ic].[UnitOfMeasure]", "UnitOfMeasureId", criteria.Value)

                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader())
                        ' An id with no row raises DoesNotExistException instead of leaving an
                        ' empty object.
                        If dr.Read() = False Then
                            Throw New DoesNotExistException(Me.GetType)
                        End If
                        With dr
                            LoadProperty(_IdProperty, .GetInteger("UnitOfMeasureId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_NumberOfUnitsProperty, .GetDecimal("NumberOfUnits"))
                            LoadProperty(_BaseUnitOfMeasureProperty, .GetInteger("BaseUnitOfMeasureId"))
                            LoadProperty(_SystemRecordProperty, .GetBoolean("IsSystemRecord"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            ' Taken from the same column as BaseUnitOfMeasure so later edits can
                            ' be detected by comparing the two.
                            _originalBaseUnitOfMeasureId = .GetInteger("BaseUnitOfMeasureId")
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                        End With

                    End Using

                    ' True when this unit is the IsDefault unit on any product or structured
                    ' product link. The UNION means one hit in either table is enough.
                    Dim cmdText As String = String.Format("SELECT NULL FROM {0} 
                                                          WHERE {1} = {2}
                                                          AND {3} = 1 
                                                    UNION 
                                                    SELECT NULL FROM {4} 
                                                          WHERE {5} = {6} 
                                                          AND {7} = 1 ",
                                                          "[ic].[ProductUnitOfMeasure]",
                                                          "UnitOfMeasureId",
                                                          Me.Id,
                                                          "IsDefault",
                                                          "[ic].[StructuredProductUnitOfMeasure]",
                                                          "UnitOfMeasureId",
                                                          Me.Id,
                                                          "IsDefault")
                    LoadProperty(_UnitOfMeasureUsedAsBaseForProductProperty, ScalarCommand.RecordExists(cmdText))
                    ' Runs after the reader is disposed, and these flags must be loaded before any
                    ' caller asks CanWriteProperty about BaseUnitOfMeasure or NumberOfUnits.
                    LoadProperty(_UnitOfMeasureUsedOnTransactionProperty, HasTransactionsRule.TransactionsExist(GetType(UnitOfMeasure), Me.Id))
                End Using
            End Using
            ' Rechecks NumberOfUnits at once so a stored fractional value on a tracked product
            ' shows as a broken rule straight after loading.
            ValidationRules.CheckRules(_NumberOfUnitsProperty)
        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate because the merge procedure handles both; the
        ''' transaction scope covers the deactivation check, the merge and the log entry.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' The log entry is written before the delete procedure runs. Both sit inside the
        ''' transaction scope, so they commit or roll back together.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of UnitOfMeasure, Integer))
            Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)
                Using fetchCmd As SqlCommand = mgr.Connection.CreateCommand()
                    fetchCmd.CommandType = CommandType.StoredProcedure
                    fetchCmd.CommandText = "[ic].[deleteUnitOfMeasure]"
                    fetchCmd.Parameters.AddWithValue("@UnitOfMeasureId", criteria.Value)
                    fetchCmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Saves through one merge procedure, then copies the id and audit values it returns back
        ''' onto the object.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Deactivating a saved record is first checked by InactiveDeleteRule. New records
                ' skip this even when inactive.
                If Not Me.IsNew AndAlso Me.Active = False Then
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(UnitOfMeasure), Me.Id, True)
                End If

                Using updateCmd As SqlCommand = mgr.Connection.CreateCommand()
                    updateCmd.CommandType = CommandType.StoredProcedure

                    updateCmd.CommandText = "[ic].[mergeUnitOfMeasure]"

                    ' InputOutput lets the procedure return the id it actually stored, which
                    ' LoadProperty applies after the call.
                    Dim idParam As SqlParameter = updateCmd.Parameters.AddWithValue("@UnitOfMeasureId", Me.Id)
                    idParam.Direction = ParameterDirection.InputOutput

                    ' Output only; the value passed in is ignored, and the procedure supplies the
                    ' saved timestamp.
                    Dim lastModifiedOnParam As SqlParameter = updateCmd.Parameters.AddWithValue("@LastModifiedOn", _LastModifiedDateTime)
                    lastModifiedOnParam.Direction = ParameterDirection.Output

                    With updateCmd
                        .Parameters.AddWithValue("@Code", Me.Code)
                        .Parameters.AddWithValue("@Description", Me.Description)
                        .Parameters.AddWithValue("@NumberOfUnits", Me.NumberOfUnits)
                        .Parameters.AddWithValue("@BaseUnitOfMeasureId", Me.BaseUnitOfMeasure)
                        .Parameters.AddWithValue("@IsActive", Me.Active)
                        .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                        .ExecuteNonQuery()

                        LoadProperty(_IdProperty, DirectCast(idParam.Value, Integer))
                        _LastModifiedDateTime = DirectCast(lastModifiedOnParam.Value, Date)
                        _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName

                        ' IsNew still reflects the state before the save here, so creation audit
                        ' fields copy the modification values only on insert, and the log action
                        ' below picks Create or Update the same way.
                        If Me.IsNew Then
                            _CreationDateTime = _LastModifiedDateTime
                            _CreatedBy = _LastModifiedBy
                        End If

                        ApplicationLog.WriteEntry(Me.Id, Me.GetType(), If(Me.IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Explicit interface members forward to the public properties so the lock infrastructure
        ''' sees the same description and id.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description() As String Implements ILockableObject.Description
            Get
                Return Me.Description
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Id() As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property

#Region " Unit Of Measure Hierarchy Command "

        ''' <summary>
        ''' Data portal command that asks the database whether a proposed base unit fits this unit's
        ''' hierarchy. The result travels back on the returned command instance.
        ''' </summary>
        <Serializable()> _
        Private Class UnitOfMeasureHierarchyCommand
            Inherits CommandBase

            Private _result As Boolean = False
            Private _unitOfMeasureId As Integer = 0
            Private _baseUnitOfMeasureId As Integer = 0
            Private _originalBaseUnitOfMeasureId As Integer = 0

            ''' <summary>
            ''' The object returned by DataPortal.Execute can be a different instance, so the result
            ''' is read from the reassigned cmd.
            ''' </summary>
            Public Shared Function IsUnitOfMeasureValid(unitOfMeasureId As Integer, originalUnitOfMeasureId As Integer, baseUnitOfMeasureId As Integer) As Boolean
                Dim cmd As UnitOfMeasureHierarchyCommand = New UnitOfMeasureHierarchyCommand With {
                                        ._unitOfMeasureId = unitOfMeasureId,
                                        ._baseUnitOfMeasureId = baseUnitOfMeasureId,
                                        ._originalBaseUnitOfMeasureId = originalUnitOfMeasureId
                                        }
                cmd = DataPortal.Execute(cmd)
                Return cmd._result
            End Function

            ''' <summary>
            ''' Starts as valid and turns invalid only if the function returns the proposed base
            ''' among its rows.
            ''' </summary>
            Protected Overrides Sub DataPortal_Execute()
                _result = True
                Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlCommand = mgr.Connection.CreateCommand()
                        cmd.CommandType = CommandType.Text
                        ' Calls the table-valued function with the unit id and original base, then
                        ' filters for the proposed base. For unit 7, original base 3 and proposed
                        ' base 9, any row with UnitOfMeasureId 9 makes the result False.
                        cmd.CommandText = String.Format("SELECT {0} 
                                                      FROM {1}
                                                                  ({2}, {3}) 
                                                      WHERE {4} = {5}",
                                                            "UnitOfMeasureId",
                                                            "[ic].[InvalidUnitOfMeasureHierarchy]",
                                                            _unitOfMeasureId,
                                                            _originalBaseUnitOfMeasureId,
                                                            "UnitOfMeasureId",
                                                            _baseUnitOfMeasureId)

                        Dim result = cmd.ExecuteScalar
                        If result IsNot Nothing Then
                            _result = False
                        End If
                    End Using
                End Using

            End Sub
        End Class

#End Region

    End Class


    ''' <summary>
    ''' Read-only lookup copy of a unit of measure, exposed through ILookupInfo for lists and
    ''' pickers.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class UnitOfMeasureInfo
        Inherits CalvefenReadOnlyBase(Of UnitOfMeasureInfo)
        Implements ILookupInfo

        Private _Id As Integer
        Private _code As String
        Private _description As String
        Private _numberOfUnits As Decimal
        Private _baseUnitOfMeasure As Integer

        Private _active As Boolean
        Private _isSystemRecord As Boolean

        Private Sub New()

        End Sub

        Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code() As String Implements ILookupInfo.Code
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements ILookupInfo.Description
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property NumberOfUnits() As Decimal
            Get
                Return _numberOfUnits
            End Get
        End Property

        Public ReadOnly Property BaseUnitOfMeasure() As Integer
            Get
                Return _baseUnitOfMeasure
            End Get
        End Property

        Public ReadOnly Property Active() As Boolean
            Get
                Return _active
            End Get
        End Property

        Public ReadOnly Property SystemRecord() As Boolean
            Get
                Return _isSystemRecord
            End Get
        End Property

        ''' <summary>
        ''' Builds a child item from a reader the caller has already positioned on a row. The caller
        ''' owns the reader and its lifetime.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As UnitOfMeasureInfo
            Return DataPortal.FetchChild(Of UnitOfMeasureInfo)(dr)
        End Function

        Public Shared Function GetObject(Id As Integer) As UnitOfMeasureInfo
            Return DataPortal.Fetch(Of UnitOfMeasureInfo)(New SingleCriteria(Of UnitOfMeasureInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Reads the same columns as the standalone fetch except IsSystemRecord, so SystemRecord
        ''' stays False for items loaded this way.
        ''' </summary>
        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("UnitOfMeasureId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _numberOfUnits = .GetDecimal("NumberOfUnits")
                _baseUnitOfMeasure = .GetInteger("BaseUnitOfMeasureId")
                _active = .GetBoolean("IsActive")
            End With
        End Sub

        ''' <summary>
        ''' Uses a parameter for the id. If no row matches, the fields keep their defaults (Id 0,
        ''' Nothing strings) instead of raising DoesNotExistException as the editable fetch does.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of UnitOfMeasureInfo, Integer))
            Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using fetchCmd As SqlCommand = mgr.Connection.CreateCommand()
                    fetchCmd.CommandType = CommandType.Text
                    fetchCmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @UomId", _
                                                "[ic].[UnitOfMeasure]", "UnitOfMeasureId")
                    fetchCmd.Parameters.AddWithValue("@UomId", criteria.Value)

                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(fetchCmd.ExecuteReader)
                        With dr
                            If .Read() Then
                                _Id = .GetInteger("UnitOfMeasureId")
                                _code = .GetString("Code")
                                _description = .GetString("Description")
                                _numberOfUnits = .GetDecimal("NumberOfUnits")
                                _baseUnitOfMeasure = .GetInteger("BaseUnitOfMeasureId")
                                _active = .GetBoolean("IsActive")
                                _isSystemRecord = .GetBoolean("IsSystemRecord")
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

    End Class
End Namespace
