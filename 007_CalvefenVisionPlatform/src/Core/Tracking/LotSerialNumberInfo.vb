Imports Csla

Namespace Core.Tracking

    ''' <summary>
    ''' Defines an object giving information about a lot
    ''' serial number record
    ''' </summary>
    <Serializable()>
    Public Class LotSerialNumberInfo
        Inherits CalvefenBusinessBase(Of LotSerialNumberInfo)

#Region " Property Definitions "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Id of the lot serial number this information 
        ''' relates to
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _LotNumberIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LotNumberId)
        ''' <summary>
        ''' Id of the lot number this serial number record
        ''' is for
        ''' </summary>
        Public ReadOnly Property LotNumberId() As Integer
            Get
                Return GetProperty(_LotNumberIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _SerialNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SerialNumber)
        ''' <summary>
        ''' Serial number this information relates to
        ''' </summary>
        Public ReadOnly Property SerialNumber() As String
            Get
                Return GetProperty(_SerialNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
        ''' <summary>
        ''' Id of the product this serial number is for
        ''' </summary>
        Public ReadOnly Property ProductId() As Integer
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LocationId)
        ''' <summary>
        ''' Id of the location containing the serial number
        ''' </summary>
        Public ReadOnly Property LocationId() As Integer
            Get
                Return GetProperty(_LocationIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionTypeId)
        ''' <summary>
        ''' Id of the transaction type where the serial number
        ''' was first added to the system
        ''' </summary>
        Public ReadOnly Property TransactionTypeId() As Integer
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionLineId)
        ''' <summary>
        ''' Id for the transaction line where the serial number 
        ''' was first added to the system
        ''' </summary>
        Public ReadOnly Property TransactionLineId() As Integer
            Get
                Return GetProperty(_TransactionLineIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsAvailableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsAvailable)
        ''' <summary>
        ''' Is the serial number available for the product
        ''' specified for the location specified
        ''' </summary>
        Public ReadOnly Property IsAvailable() As Boolean
            Get
                Return GetProperty(_IsAvailableProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsSavedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsSaved)
        ''' <summary>
        ''' Gets wheather the information has been previously saved
        ''' to the data store or not
        ''' </summary>
        Public ReadOnly Property IsSaved() As Boolean
            Get
                Return GetProperty(_IsSavedProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Reads the reader's current row only; the caller advances the reader and owns its
        ''' lifetime.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As Data.ExtendedSafeDataReader) As LotSerialNumberInfo

            Return DataPortal.FetchChild(Of LotSerialNumberInfo)(edr)

        End Function

        ''' <summary>
        ''' Builds a new, unsaved serial number record in memory; nothing is read from the data
        ''' store.
        ''' </summary>
        Friend Shared Function GetObject(ByVal productId As Integer, ByVal locationId As Integer, ByVal serialNumber As String) As LotSerialNumberInfo

            Return DataPortal.CreateChild(Of LotSerialNumberInfo)(productId, locationId, serialNumber)

        End Function

        Private Sub Child_Create(ByVal productId As Integer, ByVal locationId As Integer, ByVal serialNumber As String)
            ' The Id comes from GetNextId because the record has no stored id yet. LotNumberId,
            ' TransactionTypeId and TransactionLineId are not loaded and keep the Integer default
            ' of 0. LoadProperty sets values without running rules or authorization checks.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ProductIdProperty, productId)
            LoadProperty(_LocationIdProperty, locationId)
            LoadProperty(_SerialNumberProperty, serialNumber)
            ' New serial numbers start available and flagged unsaved, which is how IsSaved tells
            ' them apart from fetched records.
            LoadProperty(_IsAvailableProperty, True)
            LoadProperty(_IsSavedProperty, False)
            ' Called after all the properties are loaded, so the base work sees the final values.
            MyBase.Child_Create()
        End Sub

#End Region ' Factory Methods

#Region " Data Access "

        ''' <summary>
        ''' Column names must match those of the query that produced the reader. Product and
        ''' location are read from the SourceProductId and SourceLocationId columns.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)
            With edr
                ' The stored SerialNumberId becomes this object's Id.
                LoadProperty(_IdProperty, .GetInteger("SerialNumberId"))
                LoadProperty(_LotNumberIdProperty, .GetInteger("LotNumberId"))
                LoadProperty(_SerialNumberProperty, .GetString("SerialNumber"))
                LoadProperty(_ProductIdProperty, .GetInteger("SourceProductId"))
                LoadProperty(_LocationIdProperty, .GetInteger("SourceLocationId"))
                LoadProperty(_TransactionTypeIdProperty, .GetInteger("TransactionTypeId"))
                LoadProperty(_TransactionLineIdProperty, .GetInteger("TransactionLineId"))
                LoadProperty(_IsAvailableProperty, .GetBoolean("IsAvailable"))
                LoadProperty(_IsSavedProperty, .GetBoolean("IsSaved"))

                ' Audit values are set on fields directly rather than through registered
                ' properties.
                _CreatedBy = .GetString("CreatedBy")
                _CreationDateTime = .GetDateTime("CreatedOn")
                _LastModifiedBy = .GetString("LastModifiedBy")
                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
            End With
        End Sub

#End Region

    End Class

End Namespace
