' Loads a single read-only lot number record by its id through the CSLA data portal. GetObject
' wraps the id in a criteria object, and the data portal builds the instance through the private
' constructor and then calls DataPortal_Fetch. That method queries the [ic].[LotNumber] table on
' the Platform connection and copies one row into the registered properties. After the fetch, the
' object exposes those values only through getters, with no setters or save path.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Transaction.Tracking

  ''' <summary>
  ''' Serializable so the data portal can move the fetched object between its client and server
  ''' sides.
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class LotNumberDetailInfo
    Inherits CalvefenReadOnlyBase(Of LotNumberDetailInfo)

#Region " Business Methods "

    ''' <summary>
    ''' Overrides the base Id. Its value comes only from the LotNumberId column during the fetch.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
    ''' <summary>
    ''' Gets the associated source id.
    ''' </summary>
    ''' <value>The source id.</value>
    Public ReadOnly Property SourceId As Integer
      Get
        Return GetProperty(_SourceIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _LotNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LotNumber)
    ''' <summary>
    ''' Gets the lot number.
    ''' </summary>
    ''' <value>The lot number.</value>
    Public ReadOnly Property LotNumber As String
      Get
        Return GetProperty(_LotNumberProperty)
      End Get
    End Property

    ''' <summary>
    ''' Nullable so that a lot without a use-by date can hold no value instead of a made-up date.
    ''' </summary>
    Private Shared ReadOnly _UseByDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.UseByDate)
    ''' <summary>
    ''' Gets the use by date for a lot.
    ''' </summary>
    ''' <value>The use by date.</value>
    Public ReadOnly Property UseByDate As Nullable(Of DateTime)
      Get
        Return GetProperty(_UseByDateProperty)
      End Get
    End Property

    Private Shared ReadOnly _SourceProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceProductId)
    ''' <summary>
    ''' Gets the source product id.
    ''' </summary>
    ''' <value>The source product id.</value>
    Public ReadOnly Property SourceProductId As Integer
      Get
        Return GetProperty(_SourceProductIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _SourceLocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceLocationId)
    ''' <summary>
    ''' Gets the source location id.
    ''' </summary>
    ''' <value>The source location id.</value>
    Public ReadOnly Property SourceLocationId As Integer
      Get
        Return GetProperty(_SourceLocationIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _DestinationLocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DestinationLocationId)
    ''' <summary>
    ''' Gets the destination location id.
    ''' </summary>
    ''' <value>The destination location id.</value>
    Public ReadOnly Property DestinationLocationId As Integer
      Get
        Return GetProperty(_DestinationLocationIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
    ''' <summary>
    ''' Gets the associated quantity.
    ''' </summary>
    ''' <value>The quantity.</value>
    Public ReadOnly Property Quantity As Decimal
      Get
        Return GetProperty(_QuantityProperty)
      End Get
    End Property

    ''' <summary>
    ''' Filled from the numeric TransactionTypeId column, which the reader converts to the
    ''' TransactionType enumeration.
    ''' </summary>
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
    ''' <summary>
    ''' Gets the associated transaction type.
    ''' </summary>
    ''' <value>The transaction type.</value>
    Public ReadOnly Property TransactionType As TransactionType
      Get
        Return GetProperty(_TransactionTypeProperty)
      End Get
    End Property

    Private Shared ReadOnly _TransactionLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionLineId)
    ''' <summary>
    ''' Gets the transaction line id.
    ''' </summary>
    ''' <value>The transaction line id.</value>
    Public ReadOnly Property TransactionLineId As Integer
      Get
        Return GetProperty(_TransactionLineIdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Copied straight from the row's IsSaved column. It is not worked out from the object's own
    ''' state.
    ''' </summary>
    Private Shared ReadOnly _IsSavedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsSaved)
    ''' <summary>
    ''' Gets a value which indicates if the lot number has been saved.
    ''' </summary>
    ''' <value>Value which indicates if the lot number has been saved.</value>
    Public ReadOnly Property IsSaved As Boolean
      Get
        Return GetProperty(_IsSavedProperty)
      End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private so that callers must go through GetObject and the data portal. Outside code can
    ''' never construct an empty instance.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function GetObject(id As Integer) As LotNumberDetailInfo
      Return DataPortal.Fetch(Of LotNumberDetailInfo)(New SingleCriteria(Of LotNumberDetailInfo, Integer)(id))
    End Function

#End Region

#Region " Data Access "

    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of LotNumberDetailInfo, Integer))
      ' Opens the Platform connection type through the company connection manager. The Using
      ' blocks dispose the manager, command and reader even when the query throws.
      Using connectionManager As ConnectionManager(Of SqlConnection) = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)

        Using command As SqlCommand = connectionManager.Connection.CreateCommand()
          command.CommandType = CommandType.Text
          ' Only fixed table and column names are formatted into the text, giving SELECT * FROM
          ' [ic].[LotNumber] WHERE LotNumberId = @LotNumberId. The caller's id is passed as a
          ' parameter and never joined into the SQL.
          command.CommandText = [String].Format("SELECT * FROM {0} WHERE {1} = @LotNumberId", "[ic].[LotNumber]", "LotNumberId")
          command.Parameters.AddWithValue("@LotNumberId", criteria.Value)
          ' The wrapping reader reads every column by name, so the table must have each column
          ' named below. The order of the SELECT * columns does not matter.
          Using reader As New ExtendedSafeDataReader(command.ExecuteReader())
            With reader
              ' Only the first row is read. If no row matches the id, nothing is loaded: the
              ' properties keep their registered defaults and no error is raised, so callers
              ' cannot tell a missing lot from the returned object alone.
              If .Read() Then
                ' LoadProperty sets the values directly, so read-only properties can be filled
                ' while the object is being fetched.
                LoadProperty(_IdProperty, .GetInteger("LotNumberId"))
                LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                LoadProperty(_LotNumberProperty, .GetString("LotNumber"))
                LoadProperty(_UseByDateProperty, .GetNullableDateTime("UseByDate"))
                LoadProperty(_SourceProductIdProperty, .GetInteger("SourceProductId"))
                LoadProperty(_SourceLocationIdProperty, .GetInteger("SourceLocationId"))
                LoadProperty(_DestinationLocationIdProperty, .GetInteger("DestinationLocationId"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                ' The stored id must match a member of TransactionType for this conversion to give
                ' a meaningful value.
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                LoadProperty(_TransactionLineIdProperty, .GetInteger("TransactionLineId"))
                LoadProperty(_IsSavedProperty, .GetBoolean("IsSaved"))
              End If
            End With
          End Using
        End Using
      End Using
    End Sub

#End Region

  End Class

End Namespace
