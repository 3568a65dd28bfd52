' Represents one serial number within a transaction as a CSLA child business object, with each
' value held in a registered property. Instances are built only through the Friend factory
' methods, which go through DataPortal to the matching Child_Create or Child_Fetch overload. New
' and copied entries get their Id from GetNextId, while stored rows keep their database Id.
' Validation flags an entry marked as a duplicate. When the owning list's root parent tracks both
' serial and lot, it also requires a lot that exists in that root's lot list.
Imports System.Linq
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Tracking.TrackingCommon
Imports Calvefen.Vision.Platform.Validation

Namespace Core.Transaction.Tracking
<Serializable()>
Public Class SerialNumberTransactionInfo
    Inherits CalvefenGeneralBusinessBase(Of SerialNumberTransactionInfo)

    Private Shared ReadOnly _IdProperty As _
      PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _SourceIdProperty As _
     PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
    ''' <summary>
    ''' Friend so that other types in the assembly can refer to this property's registration, for
    ''' example when checking its broken rules.
    ''' </summary>
    Friend Shared _SerialNumberProperty As _
      PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SerialNumber)
    Private Shared ReadOnly _TransactionTypeProperty As _
      PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
    Friend Shared _LotNumberIdProperty As _
    PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LotNumberId)
    Private Shared ReadOnly _IsAvailableProperty As _
    PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsAvailable)
    Private Shared ReadOnly _IsSavedProperty As _
    PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsSaved)
    Private Shared ReadOnly _IsDuplicateProperty As _
    PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsDuplicate)

    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Public ReadOnly Property SourceId As Integer
        Get
            Return GetProperty(_SourceIdProperty)
        End Get
    End Property

    <Required()> _
    <StringLength(30)> _
    Public Property SerialNumber As String
        Get
            Return GetProperty(_SerialNumberProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SerialNumberProperty, value)
        End Set
    End Property

    Public ReadOnly Property TransactionType As TransactionType
        Get
            Return GetProperty(_TransactionTypeProperty)
        End Get
    End Property

    Public Property LotNumberId As Integer
        Get
            Return GetProperty(_LotNumberIdProperty)
        End Get
        Set(value As Integer)
            SetProperty(_LotNumberIdProperty, value)
        End Set
    End Property

    Public ReadOnly Property IsAvailable As Boolean
        Get
            Return GetProperty(_IsAvailableProperty)
        End Get
    End Property

    Public ReadOnly Property IsSaved As Boolean
        Get
            Return GetProperty(_IsSavedProperty)
        End Get
    End Property

    ''' <summary>
    ''' Settable only inside the assembly, so whatever detects a duplicate sets this flag, and the
    ''' AllowsDuplicates rule reports it.
    ''' </summary>
    Friend Property IsDuplicate As Boolean
        Get
            Return GetProperty(_IsDuplicateProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IsDuplicateProperty, value)
        End Set
    End Property

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ValidationRules.AddRule(AddressOf AllowsDuplicates, _SerialNumberProperty)
        ValidationRules.AddRule(AddressOf LotNumberIdRequired, _LotNumberIdProperty)

        ' Changing SerialNumber re-runs the rules on LotNumberId as well, so the lot check is
        ' refreshed whenever the serial is edited.
        ValidationRules.AddDependentProperty(_SerialNumberProperty, _LotNumberIdProperty)

        ' Setting IsDuplicate re-runs the SerialNumber rules, so AllowsDuplicates reflects the new
        ' flag at once.
        ValidationRules.AddDependentProperty(_IsDuplicateProperty, _SerialNumberProperty)

    End Sub

    Private Shared Function AllowsDuplicates(target As SerialNumberTransactionInfo, e As Csla.Validation.RuleArgs) As Boolean
        If target.IsDuplicate Then
            e.Description = "Product does not allow duplicate serial numbers"
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Applies only when the parent is a SerialNumberTransactionInfoList whose RootParent exists
    ''' and uses TrackingType.SerialAndLot; a detached entry or a serial-only root always passes.
    ''' Under that tracking type, LotNumberId must equal the Id of some entry in
    ''' RootParent.LotNumbers. For example, a new entry from NewObject has LotNumberId 0 and fails
    ''' unless a lot with Id 0 is present.
    ''' </summary>
    Private Shared Function LotNumberIdRequired(target As SerialNumberTransactionInfo, e As Csla.Validation.RuleArgs) As Boolean
        Dim snList = TryCast(target.Parent, SerialNumberTransactionInfoList)
        If Not snList Is Nothing AndAlso Not snList.RootParent Is Nothing AndAlso snList.RootParent.TrackingType = TrackingType.SerialAndLot Then
            Dim lotNumbers = snList.RootParent.LotNumbers
            If Not lotNumbers.Any(Function(l) l.Id.Equals(target.LotNumberId)) Then
                e.Description = "A valid lot must be assigned"
                Return False
            End If
        End If
        Return True
    End Function

#Region " Factory Methods "
    ''' <summary>
    ''' Private so that instances come only from the factory methods through DataPortal.
    ''' </summary>
    Private Sub New()
        DisableIEditableObject = True
    End Sub

    Friend Shared Function [GetObject](ByVal serialNumber As String, ByVal lotNumberId As Integer) As SerialNumberTransactionInfo
        Return DataPortal.CreateChild(Of SerialNumberTransactionInfo)(serialNumber, lotNumberId)
    End Function

    Friend Shared Function [GetObject](ByVal edr As ExtendedSafeDataReader, fromSource As Boolean) As SerialNumberTransactionInfo
        Return DataPortal.FetchChild(Of SerialNumberTransactionInfo)(edr, fromSource)
    End Function

    Friend Shared Function [NewObject]() As SerialNumberTransactionInfo
        Return DataPortal.CreateChild(Of SerialNumberTransactionInfo)()
    End Function


    Friend Shared Function [GetObject](ByVal serialNumberInfo As SerialNumberTransactionInfo) As SerialNumberTransactionInfo
        Return DataPortal.FetchChild(Of SerialNumberTransactionInfo)(serialNumberInfo)
    End Function

    ''' <summary>
    ''' Reached from GetObject(serialNumber, lotNumberId); the Id comes from GetNextId rather than
    ''' from storage.
    ''' </summary>
    Private Overloads Sub Child_Create(ByVal serialNumber As String, ByVal lotNumberId As Integer)
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_SerialNumberProperty, serialNumber)
        LoadProperty(_LotNumberIdProperty, lotNumberId)
        MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' With fromSource True, the row is treated as a source record: the entry gets a fresh Id from
    ''' GetNextId, and the row's SerialNumberId becomes SourceId. Otherwise the row is this entry's
    ''' own stored record, so SerialNumberId is the Id and SourceId is read from its own column.
    ''' </summary>
    Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader, fromSource As Boolean)
        With edr
            If fromSource Then
                LoadProperty(_IdProperty, GetNextId())
                LoadProperty(_SourceIdProperty, .GetInteger("SerialNumberId"))
            Else
                LoadProperty(_IdProperty, .GetInteger("SerialNumberId"))
                LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
            End If
            LoadProperty(_SerialNumberProperty, .GetString("SerialNumber"))
            LoadProperty(_LotNumberIdProperty, .GetInteger("LotNumberId"))
            LoadProperty(_IsAvailableProperty, .GetBoolean("IsAvailable"))
            LoadProperty(_IsSavedProperty, .GetBoolean("IsSaved"))
            ' The integer TransactionTypeId column is converted to the TransactionType enumeration
            ' as it is loaded.
            LoadPropertyConvert(_TransactionTypeProperty, .GetInteger("TransactionTypeId"))
        End With
    End Sub

    ''' <summary>
    ''' Blank entry with no lot assigned; under serial-and-lot tracking it breaks
    ''' LotNumberIdRequired until a valid lot is set.
    ''' </summary>
    Private Overloads Sub Child_Create()
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_LotNumberIdProperty, 0)
        MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Copies only the serial number and lot into an entry with a new Id. SourceId, IsAvailable,
    ''' IsSaved and TransactionType keep their defaults.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal serialNumberInfo As SerialNumberTransactionInfo)
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_SerialNumberProperty, serialNumberInfo.SerialNumber)
        LoadProperty(_LotNumberIdProperty, serialNumberInfo.LotNumberId)
    End Sub

    ''' <summary>
    ''' LoadProperty sets the value without running validation rules or marking the object changed,
    ''' so neither method re-checks LotNumberIdRequired.
    ''' </summary>
    Friend Sub UpdateId(newId As Integer)
        LoadProperty(_IdProperty, newId)
    End Sub
    Friend Sub UpdateLotNumberId(newId As Integer)
        LoadProperty(_LotNumberIdProperty, newId)
    End Sub
#End Region

End Class
End Namespace
