Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Admin.Customisation

  ''' <summary>
  ''' Editable panel definition stored through the admin CustomDataLookup procedures; a panel
  ''' flagged as System refuses every property write and every file import.
  ''' </summary>
  <Serializable()> _
  Public Class CustomInformationPanel
    Inherits CalvefenBusinessBase(Of CustomInformationPanel)
    Implements ILockableObject

#Region " Business Methods "

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    ''' <summary>
    ''' Marked required so validation covers it; DataPortal_Create seeds it with Customer, so a new
    ''' object starts with a value.
    ''' </summary>
    <Required()>
    Public Property ObjectType As Core.Enumerations.ObjectType
      Get
        Return GetProperty(_ObjectTypeProperty)
      End Get
      Set(value As Core.Enumerations.ObjectType)
        SetProperty(_ObjectTypeProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of Core.Enumerations.ObjectType) = RegisterProperty(Of Core.Enumerations.ObjectType)(Function(c) c.ObjectType)

    Public Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
      Set(value As String)
        SetProperty(_DescriptionProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    Public Property Active() As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
      Set(value As Boolean)
        SetProperty(_ActiveProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    ''' <summary>
    ''' System has no setter and DoInsertUpdate never sends it, so it is only loaded from IsSystem
    ''' and can only change in the database.
    ''' </summary>
    Public ReadOnly Property System() As Boolean
      Get
        Return GetProperty(_SystemProperty)
      End Get
    End Property
    Private Shared ReadOnly _SystemProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.System)

    Public Property DataSourceXML() As String
      Get
        Return GetProperty(_DataSourceXMLProperty)
      End Get
      Set(value As String)
        SetProperty(_DataSourceXMLProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _DataSourceXMLProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DataSourceXML)

    ''' <summary>
    ''' The layout is kept as raw bytes; Nothing is stored as a database null when saved.
    ''' </summary>
    Public Property DefaultLayout() As Byte()
      Get
        Return GetProperty(_DefaultLayout)
      End Get
      Set(value() As Byte)
        SetProperty(_DefaultLayout, value)
      End Set
    End Property
    Private Shared ReadOnly _DefaultLayout As PropertyInfo(Of Byte()) = _
                                                    RegisterProperty(Of Byte())(Function(c) c.DefaultLayout)

    ''' <summary>
    ''' Serialises the whole object, business state included, with BinaryFormatter for
    ''' LoadFromBinaryFile to read back; FileMode.Create overwrites an existing file.
    ''' </summary>
    Public Sub SaveToBinaryFile(filePath As String)
      Using fs = File.Open(filePath, FileMode.Create, FileAccess.ReadWrite)
        Dim bf As New BinaryFormatter
        bf.Serialize(fs, Me)
      End Using
    End Sub

    ''' <summary>
    ''' Copies an exported panel's values into this instance instead of replacing it; properties
    ''' without a setter, such as Id and System, are skipped, so this object keeps its own key and
    ''' flag.
    ''' </summary>
    Public Sub LoadFromBinaryFile(filePath As String)

      If Not System Then

        Using fs = File.Open(filePath, FileMode.Open, FileAccess.Read)
          Dim bf As New BinaryFormatter
          ' The binder is given the expected type, and DirectCast throws InvalidCastException if
          ' the stream yields any other type.
          bf.Binder = New CustomisationFileBinder(GetType(CustomInformationPanel))
          Dim imported As CustomInformationPanel = DirectCast(bf.Deserialize(fs), CustomInformationPanel)

          ' BypassPropertyChecks lets the setters run without per-property authorisation and rule
          ' checks, so the rules are run once afterwards.
          Using BypassPropertyChecks
            For Each p In Me.GetType().GetProperties
              If p.CanWrite Then
                AssignValue(p.Name, imported)
              End If
            Next
          End Using
          ' Rules skipped during the copy run here to refresh validity, and MarkDirty makes the
          ' next Save write the imported values.
          CheckRules()
          MarkDirty()
        End Using
      Else
        ' System panels are refused before the file is opened.
        Throw New System.Exception("Imports are not allowed on system information panels")
      End If

    End Sub

    Private Sub AssignValue(propertyName As String, source As CustomInformationPanel)

      ' Any exception while copying is swallowed, so a property that fails keeps its current value
      ' and the loop continues.
      Try
        ' Reads the named property from the source and writes it to this object by reflection;
        ' both objects have the same type, so the lookup finds the same property.
        Me.GetType().GetProperty(propertyName).SetValue(Me, Me.GetType().GetProperty(propertyName).GetValue(source, Nothing), Nothing)
      Catch ex As System.Exception

      End Try

    End Sub

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      ' With System set, this returns False for every property, so each setter of a system panel
      ' fails the write check.
      Return Not System AndAlso MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
    End Sub


#End Region

#Region " Authorisation Rules "

#End Region

#Region " Factory Methods "

    Private Sub New()
      ' require use of factory methods
    End Sub

    Protected Overrides Sub DataPortal_Create()

      ' The Id from GetNextId only stands while the object is new; DoInsertUpdate replaces it with
      ' the key returned by the merge procedure.
      LoadProperty(_IdProperty, GetNextId)
      LoadProperty(_ObjectTypeProperty, Core.Enumerations.ObjectType.Customer)
      LoadProperty(_ActiveProperty, True)
      MyBase.DataPortal_Create()

    End Sub

    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of CustomInformationPanel, Integer))

      Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cm = cn.Connection.CreateCommand
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "[admin].[getCustomDataLookup]"

          cm.Parameters.AddWithValue("@CustomDataLookupId", criteria.Value)

          Using dr = New ExtendedSafeDataReader(cm.ExecuteReader)

            ' A missing key raises DoesNotExistException instead of returning an empty object.
            If Not dr.Read Then
              Throw New DoesNotExistException(GetType(CustomInformationPanel))
            End If

            LoadProperty(_IdProperty, dr.GetInteger("CustomDataLookupId"))
            LoadProperty(_ObjectTypeProperty, dr.GetEnum(Of Core.Enumerations.ObjectType)("ObjectTypeId"))
            LoadProperty(_DescriptionProperty, dr.GetString("Description"))
            LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
            LoadProperty(_SystemProperty, dr.GetBoolean("IsSystem"))
            LoadProperty(_DataSourceXMLProperty, dr.GetString("QueryXML"))
            ' TryCast leaves the layout as Nothing when the column holds DBNull or any value that
            ' is not a byte array.
            LoadProperty(Of Byte())(_DefaultLayout, TryCast(dr.GetValue("DefaultLayout"), Byte()))

          End Using
        End Using
      End Using

    End Sub


#End Region

#Region " Data Access "

    ''' <summary>
    ''' Insert and update share one merge procedure; the transaction scope wraps the procedure call
    ''' and the log entry.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()

      DoInsertUpdate()

    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
      DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete(criteria As SingleCriteria(Of CustomInformationPanel, Integer))

      Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        ' The delete is logged by key before the procedure runs.
        ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
        Using cm = cn.Connection.CreateCommand

          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "[admin].[deleteCustomDataLookup]"
          cm.Parameters.AddWithValue("@CustomDataLookupId", criteria.Value)

          cm.ExecuteNonQuery()

        End Using
      End Using
    End Sub

    Private Sub DoInsertUpdate()

      Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cm = cn.Connection.CreateCommand

          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "[admin].[mergeCustomDataLookup]"

          ' The key travels both ways: the procedure gets the current Id and returns the stored
          ' one, which then becomes the object's Id.
          Dim pi As SqlParameter = _
                    cm.Parameters.AddWithValue("@CustomDataLookupId", Me.Id)
          pi.Direction = ParameterDirection.InputOutput
          cm.Parameters.AddWithValue("@ObjectTypeId", Me.ObjectType)
          cm.Parameters.AddWithValue("@Description", Me.Description)
          cm.Parameters.AddWithValue("@IsActive", Me.Active)
          cm.Parameters.AddWithValue("@QueryXML", Me.DataSourceXML)

          'we need to add this as a varbinary because we want to store the full 
          'array rather than the image itself which would result in a massive
          'buffer being created and the end of the storage.
          cm.Parameters.AddWithValue("@DefaultLayout", IIf(Me.DefaultLayout Is Nothing, DBNull.Value, Me.DefaultLayout)).SqlDbType = SqlDbType.VarBinary

          cm.ExecuteNonQuery()
          LoadProperty(_IdProperty, Convert.ToInt32(pi.Value))
          ' IsNew is still True at this point on a first save, so inserts log Add and later saves
          ' log Update.
          ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Add, ApplicationLogAction.Update))

        End Using
      End Using

    End Sub

#End Region

#Region "ILockable"

    ''' <summary>
    ''' The explicit ILockableObject members only forward to the public Description and Id.
    ''' </summary>
    Private ReadOnly Property Description1 As String Implements ILockableObject.Description
      Get
        Return Description
      End Get
    End Property

    Private ReadOnly Property Id1 As Integer Implements ILockableObject.Id
      Get
        Return Id
      End Get
    End Property

#End Region
  End Class

End Namespace
