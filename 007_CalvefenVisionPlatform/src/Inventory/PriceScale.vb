' Defines a price-scale record as an editable CSLA business object, plus read-only projections of
' it, all reading the [ic].[PriceScale] table through the platform connection manager. PriceScale
' is created with defaults, fetched by id, and saved through one merge stored procedure for both
' insert and update; deletes go to a separate procedure. Each save and delete is written to the
' application log. PriceScaleInfo and PriceScaleLookupInfo are child rows filled from a data
' reader by their owning lists, which join [gl].[Currency] to add the currency code. Both lists
' can return every row or only the rows modified on or after a given date.
Option Strict On
Option Explicit On
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory

    ''' <summary>
    ''' Editable price scale whose four public values map to the PriceScaleId, Code, Description,
    ''' CurrencyId and IsActive columns. It also exposes its description and id to the locking
    ''' infrastructure through ILockableObject.
    ''' </summary>
    <Serializable()> _
    Public Class PriceScale
        Inherits CalvefenBusinessBase(Of PriceScale)
        Implements ILockableObject

#Region "Business Methods"
#Region "Properties"
        ''' <summary>
        ''' Each registration is shared metadata, so it is kept out of serialization; the
        ''' per-instance values are read and written through GetProperty, SetProperty and
        ''' LoadProperty on the base class.
        ''' </summary>
        <NonSerialized()> _
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        <NonSerialized()> _
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Besides the required and length attributes, Code must be unique across the table; that
        ''' rule is added in AddBusinessRules.
        ''' </summary>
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

        <NonSerialized()> _
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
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
        <NonSerialized()> _
        Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Currency)
        <Required()> _
        Public Property Currency() As Integer
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
            Set(value As Integer)
                SetProperty(_CurrencyProperty, value)
            End Set
        End Property
        <NonSerialized()> _
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property
#End Region

        ''' <summary>
        ''' For a saved record, Currency becomes read-only when CanMakeRecordInactive returns False
        ''' for this id, so a dependent record can block a currency change. New objects and all
        ''' other properties fall through to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If Not IsNew AndAlso propertyName.Equals(_CurrencyProperty.Name) Then
                If Not InactiveDeleteRule.CanMakeRecordInactive(GetType(PriceScale), Me.Id, False) Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' The duplicate rule checks the Code column of [ic].[PriceScale] and identifies the
        ''' current row by PriceScaleId, so that an existing record does not count as its own
        ''' duplicate.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[ic].[PriceScale]", "Code", "PriceScaleId"))
        End Sub

        ''' <summary>
        ''' The constructor is private, so instances come only from the CSLA data portal methods
        ''' below.
        ''' </summary>
        Private Sub New()
            'Empty
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' A new object gets its id from GetNextId, currency id 1 and the active flag set, all
        ''' loaded without triggering validation. The base create runs last, so it sees these
        ''' values.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_CurrencyProperty, 1)
            LoadProperty(_ActiveProperty, True)
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads one row by id with a parameterized query. The audit fields are set directly, and a
        ''' missing row raises DoesNotExistException instead of returning an empty object.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of PriceScale, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @PriceScaleId", "[ic].[PriceScale]", "PriceScaleId")
                    cmd.Parameters.AddWithValue("@PriceScaleId", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read() Then
                            With dr
                                LoadProperty(_IdProperty, .GetInteger("PriceScaleId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                ' The audit values go into base-class fields, not registered
                                ' properties, so they do not mark the object as changed.
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            End With
                        Else
                            Throw New DoesNotExistException(GetType(PriceScale))
                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update run the same merge procedure, each inside a TransactionScope; the
        ''' procedure decides whether the row exists.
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
        ''' The log entry is written before the delete procedure runs, inside the same transaction
        ''' scope and the same connection-manager block.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of PriceScale, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deletePriceScale]"
                    cmd.Parameters.AddWithValue("@PriceScaleId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub
        ''' <summary>
        ''' Sends all values to [ic].[mergePriceScale], then reads back the id and timestamp the
        ''' procedure returns and refreshes the audit fields from them.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' Only an existing record being saved as inactive goes through this check, and it
                ' runs before the merge command is built.
                If Not IsNew AndAlso Not Active Then
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(PriceScale), Me.Id, True)
                End If

                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[mergePriceScale]"
                    ' The id is both sent and returned. For a new object the procedure's output
                    ' value replaces the id that came from GetNextId.
                    Dim idCommand = cmd.Parameters.AddWithValue("@PriceScaleId", Me.Id)
                    idCommand.Direction = ParameterDirection.InputOutput
                    ' Now is only the input value. The timestamp kept afterwards is whatever the
                    ' procedure writes back to this parameter.
                    Dim lastModifiedOnCommand = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    lastModifiedOnCommand.Direction = ParameterDirection.InputOutput
                    With cmd.Parameters
                        .AddWithValue("@Code", Me.Code)
                        .AddWithValue("@Description", Me.Description)
                        .AddWithValue("@IsActive", Me.Active)
                        .AddWithValue("@CurrencyId", Me.Currency)
                        ' The same user name is stored on the object afterwards, so the object's
                        ' audit fields match what was sent.
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With
                    cmd.ExecuteNonQuery()
                    ' DirectCast needs the outputs to come back as a boxed Integer and DateTime; a
                    ' DBNull output here would throw InvalidCastException.
                    LoadProperty(_IdProperty, DirectCast(idCommand.Value, Integer))
                    _LastModifiedDateTime = DirectCast(lastModifiedOnCommand.Value, DateTime)
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName
                    ' IsNew is still True during an insert because CSLA marks the object old only
                    ' after the data portal call returns, so the creation fields are filled only
                    ' on first save.
                    If Me.IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                    ' For the same reason, an insert logs Create and an update logs Update, both
                    ' under the id returned by the procedure.
                    ApplicationLog.WriteEntry(Id, Me.GetType(), If(Me.IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                End Using
            End Using
        End Sub
#End Region

#Region "ILockableObject"
        ''' <summary>
        ''' The explicit interface members simply forward to the public Description and Id.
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
#End Region

    End Class


    ''' <summary>
    ''' Read-only row for PriceScaleInfoList, carrying the currency id and the joined currency code
    ''' alongside the price-scale columns.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class PriceScaleInfo
        Inherits CalvefenReadOnlyBase(Of PriceScaleInfo)

#Region " Properties & Methods "
        Private _Id As Integer

        Private _code As String

        Private _description As String

        Private _currencyId As Integer

        Private _currencyCode As String

        Private _isActive As Boolean

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code() As String
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property CurrencyId() As Integer
            Get
                Return _currencyId
            End Get
        End Property

        Public ReadOnly Property CurrencyCode() As String
            Get
                Return _currencyCode
            End Get
        End Property

        Public ReadOnly Property IsActive() As Boolean
            Get
                Return _isActive
            End Get
        End Property

#End Region

#Region " Factory Methods "


        Private Sub New()
            'Empty
        End Sub

        ''' <summary>
        ''' Called by the owning list for each reader row; FetchChild routes the reader to
        ''' Child_Fetch below.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As PriceScaleInfo
            Return DataPortal.FetchChild(Of PriceScaleInfo)(dr)
        End Function

        ''' <summary>
        ''' Reads the current reader row only. The caller has already advanced the reader and must
        ''' have selected a CurrencyCode column.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("PriceScaleId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _isActive = .GetBoolean("IsActive")
                _currencyId = .GetInteger("CurrencyId")
                _currencyCode = .GetString("CurrencyCode")
            End With
        End Sub

#End Region
    End Class

    ''' <summary>
    ''' Read-only list of every price scale with its currency code; an optional date limits it to
    ''' rows changed since that date.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class PriceScaleInfoList
        Inherits CalvefenReadOnlyListBase(Of PriceScaleInfoList, PriceScaleInfo)

#Region " CSLA data access "
        Private Sub New()
            'Empty
        End Sub

        ''' <summary>
        ''' The parameterless fetch passes a criteria with no date, which takes the unfiltered path
        ''' below.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of PriceScaleInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PriceScaleInfoList, Date?))
            ' The list is unlocked and list-change events are suppressed while rows are added,
            ' then both are restored at the end.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' The {4} placeholder is the currency table's Code, aliased to CurrencyCode.
                    ' The left outer join keeps a price scale even when no currency row matches
                    ' its CurrencyId.
                    cmd.CommandText = String.Format("SELECT P.{0}, P.{1} ,P.{2}, P.{3},
                                     C.{4} AS CurrencyCode, P.{5}  
                                FROM {6} P 
                                LEFT OUTER JOIN {7} C ON C.{8} = P.{9}", _
                                        "PriceScaleId", "Code", "Description", "CurrencyId",
                                        "Code", "IsActive", "[ic].[PriceScale]", "[gl].[Currency]",
                                        "CurrencyId", "CurrencyId")

                    ' With a date d, the query gains WHERE P.LastModifiedOn >= @LastRetrievalDate
                    ' bound to d, so rows changed at or after d are returned; without a date the
                    ' statement has no WHERE clause.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE P.{0} >= @LastRetrievalDate",
                                                                 "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            ' Each row becomes a child object through PriceScaleInfo.GetObject,
                            ' which reads the reader's current position.
                            Add(PriceScaleInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class


#Region " Class "
    ''' <summary>
    ''' Lookup row exposed through ILookupInfo by id, code and description. Unlike PriceScaleInfo,
    ''' it carries the currency code but not the currency id.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class PriceScaleLookupInfo
        Inherits CalvefenReadOnlyBase(Of PriceScaleLookupInfo)
        Implements ILookupInfo

#Region " Business Properties "

        Private _id As Integer
        Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id
            Get
                Return _id
            End Get
        End Property
        ''' <summary>
        ''' Gets the Code value
        ''' </summary>
        ''' <value>The Code value</value>
        Private _code As String
        Public ReadOnly Property Code() As String Implements ILookupInfo.Code
            Get
                Return Me._code
            End Get
        End Property

        ''' <summary>
        ''' Gets the Description value
        ''' </summary>
        ''' <value>The Description value</value>
        Private _description As String
        Public ReadOnly Property Description() As String Implements ILookupInfo.Description
            Get
                Return Me._description
            End Get
        End Property


        ''' <summary>
        ''' Gets the CurrencyCode value
        ''' </summary>
        ''' <value>The CurrencyCode value</value>
        Private _currencyCode As String
        Public ReadOnly Property CurrencyCode() As String
            Get
                Return Me._currencyCode
            End Get
        End Property


        ''' <summary>
        ''' Gets the IsActive value
        ''' </summary>
        ''' <value>The IsActive value</value>
        Private _isActive As Boolean
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return Me._isActive
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Used by PriceScaleLookupInfoList for each reader row; FetchChild dispatches to
        ''' Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As PriceScaleLookupInfo
            Return DataPortal.FetchChild(Of PriceScaleLookupInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        Private Sub New()
            ' require use of factory methods.
        End Sub

        ''' <summary>
        ''' Loads the object from the passed data reader
        ''' </summary>
        ''' <param name="dr">Data reader containing the data to load.</param>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _id = .GetInteger("PriceScaleId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _currencyCode = .GetString("CurrencyCode")
                _isActive = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Lookup list of price scales with currency codes. It exposes a cache repository to the base
    ''' class and can be filtered by last-modified date like PriceScaleInfoList.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class PriceScaleLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of PriceScaleLookupInfoList, PriceScaleLookupInfo)

#Region " Infrastructure "
        ''' <summary>
        ''' Overrides the base-class cache member to hand back this list's repository, which was
        ''' created with the name PriceScale and Nothing.
        ''' </summary>
        Friend Overloads Overrides ReadOnly Property CacheProperities As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

        Private _CacheProperties As CacheRepository = New CacheRepository("PriceScale", Nothing)
#End Region

#Region " CSLA data access "

        Private Sub New()
            ' require use of factory method 
        End Sub

        ''' <summary>
        ''' With no date supplied, every matching price scale is loaded.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of PriceScaleLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PriceScaleLookupInfoList, Date?))
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' An inner join is used here, so a price scale whose CurrencyId has no row in
                    ' [gl].[Currency] is left out of the lookup list, unlike in
                    ' PriceScaleInfoList.
                    cmd.CommandText = String.Format("SELECT P.{0}, 
                                     P.{1}  ,  
                                     P.{2}, 
                                     C.{3} AS CurrencyCode, 
                                     P.{4} 
                                FROM {5} P 
                               INNER JOIN {6} C 
                                  ON C.{7} = P.{8} ", _
                                        "PriceScaleId", "Code",
                                        "Description", "Code",
                                        "IsActive", "[ic].[PriceScale]", "[gl].[Currency]",
                                        "CurrencyId", "CurrencyId")

                    ' The date filter is appended after the join's ON clause. This works because
                    ' the base statement has no WHERE of its own.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE P.{0} >= @LastRetrievalDate",
                                                                 "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Add(PriceScaleLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Locking the list again after loading makes callers see it as read-only; change
            ' events resume only after all rows are in.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region
End Namespace
