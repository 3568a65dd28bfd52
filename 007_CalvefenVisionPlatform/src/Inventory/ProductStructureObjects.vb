' Defines read-only business objects and lists that load product structures and structures from
' the platform database. Each of the three list classes runs a text SELECT over one table,
' optionally keeps only rows whose LastModifiedOn is on or after a given date, and adds one child
' per reader row through that item type's GetObject, which hands the current row to Child_Fetch.
' While filling, a list clears its read-only flag and turns off change notifications, then
' restores both after the reader is exhausted. ProductStructureDetailInfo is fetched on its own by
' id and loads its segment list from the database the first time the list is asked for.
Option Strict On
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core.Cache


Namespace Inventory

   <Serializable()> _
   Public NotInheritable Class StructureLookupInfoList
      Inherits CalvefenReadOnlyListBase(Of StructureLookupInfoList, StructureLookupInfo)


      ''' <summary>
      ''' Each list instance builds its own repository, named "Structure" with a Nothing second
      ''' argument, and returns it through CacheProperities.
      ''' </summary>
      Private _CacheProperties As New CacheRepository("Structure", Nothing)
        ''' <summary>
        ''' Observer/Visitor Pattern for Model Updates
        ''' </summary>
        Friend Overrides ReadOnly Property CacheProperities() As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property


#Region "Constructors & Fetch"

        ''' <summary>
        ''' Private so that instances come only from the data portal, which calls one of the
        ''' DataPortal_Fetch overloads.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Passes a criteria holding no date, so the overload below adds no WHERE clause and every
        ''' row of the table is loaded.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of StructureLookupInfoList, Date?)(Nothing))
        End Sub

        ''' <summary>
        ''' With a date in criteria, only rows modified on or after it are added. With Nothing, the
        ''' whole table is returned.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StructureLookupInfoList, Date?))
            ' A read-only list rejects Add, so the flag has to be cleared before the loop and set
            ' again afterwards.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' Column and table names are constant literals placed by String.Format. The
                    ' date filter is appended below as a SQL parameter, not as text.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, " & vbCrLf & "                                     {2}, {3}," & vbCrLf & "                                     {4}" & vbCrLf & "                                FROM {5}",
                                                    "StructureId",
                                                    "Code",
                                                    "Description",
                                                    "IsActive",
                                                    "StructureTypeId",
                                                    "[ic].[Structure]")
                    ' HasValue is False for the parameterless fetch, so the command stays an
                    ' unfiltered SELECT.
                    If criteria.Value.HasValue Then
                        ' Appended after the FROM clause. There is no ORDER BY, so items keep
                        ' whatever row order the database returns.
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If
                    ' Each successful Read leaves the reader on one row, which the child's
                    ' Child_Fetch reads by column name.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While dr.Read()
                            Add(StructureLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Locks the list again so that callers cannot add or remove items after the fetch.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region


    End Class

End Namespace

Namespace Inventory

   ''' <summary>
   ''' Read-only view of one ProductStructure row, loaded by id as a root object. Segments and the
   ''' Level derived from them are loaded separately on demand.
   ''' </summary>
   <Serializable()> _
   Public NotInheritable Class ProductStructureDetailInfo
      Inherits CalvefenReadOnlyBase(Of ProductStructureDetailInfo)


#Region "Business Properties"


        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Id Identifier
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


      ''' <summary>
      ''' Code associated with Structure
      ''' </summary>
      Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

      ''' <summary>
      ''' Code associated with Structure
      ''' </summary>
      Public ReadOnly Property Code() As String
         Get
            Return GetProperty(_CodeProperty)
         End Get
      End Property

      ''' <summary>
      ''' Description of Structure
      ''' </summary>
      Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

      ''' <summary>
      ''' Description of Structure
      ''' </summary>
      Public ReadOnly Property Description() As String
         Get
            Return GetProperty(_DescriptionProperty)
         End Get
      End Property

      ''' <summary>
      ''' Is the structure currently active and usable
      ''' </summary>
      Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

      ''' <summary>
      ''' Is the structure currently active and usable
      ''' </summary>
      Public ReadOnly Property Active() As Boolean
         Get
            Return GetProperty(_ActiveProperty)
         End Get
      End Property

      ''' <summary>
      ''' Structure level derived from how many segments are in the structure.
      ''' </summary>
      Public ReadOnly Property Level() As Integer
         Get
            ' Reading Level triggers the lazy segment load in Segments, so its first call runs a
            ' database query.
            Return Segments.Count
         End Get
      End Property

      ''' <summary>
      ''' List of code segments that make up the structure.
      ''' </summary>
      Private Shared ReadOnly _SegmentsProperty As PropertyInfo(Of ProductStructureSegmentDetailInfoList) = RegisterProperty(Of ProductStructureSegmentDetailInfoList)(Function(c) c.Segments)

      ''' <summary>
      ''' List of code segments that make up the structure.
      ''' </summary>
      Public ReadOnly Property Segments() As ProductStructureSegmentDetailInfoList
         Get
            ' The list is fetched only on first access and stored in the field manager, so later
            ' reads reuse it. If no row was found, Id is 0 and GetList is called with 0.
            If Not FieldManager.FieldExists(_SegmentsProperty) Then
               LoadProperty(_SegmentsProperty, ProductStructureSegmentDetailInfoList.GetList(Id))
            End If
            Return GetProperty(_SegmentsProperty)
         End Get
      End Property


#End Region

      ''' <summary>
      ''' Becomes True only when the fetch finds a matching row. For an unknown id, GetObject still
      ''' returns an object with default values and IsValid False.
      ''' </summary>
      Private _isValid As Boolean = False
      Public ReadOnly Property IsValid As Boolean
         Get
            Return _isValid
         End Get
      End Property

#Region "Constructors & Fetch"


      Private Sub New()
         ' Prevent direct creation -> Use the Factory Methods
      End Sub

      ''' <summary>
      ''' DataPortal.Fetch creates the object through the private constructor and runs the
      ''' DataPortal_Fetch overload below with this id.
      ''' </summary>
      Public Shared Function GetObject(ByVal Id As Integer) As ProductStructureDetailInfo
         Return DataPortal.Fetch(Of ProductStructureDetailInfo)(New SingleCriteria(Of ProductStructureDetailInfo, Integer)(Id))
      End Function

      Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProductStructureDetailInfo, Integer))
         Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = cm.Connection.CreateCommand()
               cmd.CommandType = CommandType.Text
               ' SELECT * returns every column, but only ProductStructureId, Code, Description and
               ' IsActive are read.
               cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductStructureId",
                                               "[ic].[ProductStructure]",
                                               "ProductStructureId")
               cmd.Parameters.AddWithValue("@ProductStructureId", criteria.Value)

               Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                  With dr
                     ' Only the first row is read. The filter is on ProductStructureId, and with
                     ' no row the properties keep their defaults.
                     If .Read Then
                        _isValid = True
                        LoadProperty(_IdProperty, .GetInteger("ProductStructureId"))
                        LoadProperty(_CodeProperty, .GetString("Code"))
                        LoadProperty(_DescriptionProperty, .GetString("Description"))
                        LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                     End If
                  End With
               End Using
            End Using
         End Using
      End Sub

#End Region

   End Class

End Namespace

Namespace Inventory

   ''' <summary>
   ''' Read-only product structure item kept in plain fields and built from the current reader row
   ''' by ProductStructureInfoList.
   ''' </summary>
   <Serializable()> _
   Public NotInheritable Class ProductStructureInfo
      Inherits CalvefenReadOnlyBase(Of ProductStructureInfo)


#Region " Business Properties & Methods "

      ''' <summary>
      ''' Unique identifier for produy structure
      ''' </summary>
      Private _Id As Integer

      ''' <summary>
      ''' Unique identifier for produy structure
      ''' </summary>
      Public Overrides ReadOnly Property Id() As Integer
         Get
            Return _Id
         End Get
      End Property

      ''' <summary>
      ''' Code associated with Structure
      ''' </summary>
      Private _Code As String

      ''' <summary>
      ''' Code associated with Structure
      ''' </summary>
      Public ReadOnly Property Code() As String
         Get
            Return _Code
         End Get
      End Property

      ''' <summary>
      ''' Description of Structure
      ''' </summary>
      Private _Description As String

      ''' <summary>
      ''' Description of Structure
      ''' </summary>
      Public ReadOnly Property Description() As String
         Get
            Return _Description
         End Get
      End Property


      ''' <summary>
      ''' Is the structure active or not
      ''' </summary>
      Private _isActive As Boolean

      ''' <summary>
      ''' Is the structure active or not
      ''' </summary>
      Public ReadOnly Property IsActive() As Boolean
         Get
            Return _isActive
         End Get
      End Property

#End Region

#Region " Constructors & Factory "

      Private Sub New()
      End Sub

      ''' <summary>
      ''' FetchChild creates the item and passes the reader, already positioned on a row, to
      ''' Child_Fetch. The caller owns the reader and advances it.
      ''' </summary>
      Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductStructureInfo
         Return DataPortal.FetchChild(Of ProductStructureInfo)(dr)
      End Function

      ''' <summary>
      ''' Reads its four columns by name, so the caller's SELECT must include ProductStructureId,
      ''' Code, Description and IsActive.
      ''' </summary>
      Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
         With dr
            _Id = .GetInteger("ProductStructureId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _isActive = .GetBoolean("IsActive")
         End With
      End Sub

#End Region

   End Class

End Namespace

Namespace Inventory

   <Serializable()> _
   Public NotInheritable Class ProductStructureInfoList
      Inherits CalvefenReadOnlyListBase(Of ProductStructureInfoList, ProductStructureInfo)


#Region " Constructors & Fetch "


      Private Sub New()
      End Sub

      ''' <summary>
      ''' Same no-date path as the other lists: the criteria is empty, so all product structures are
      ''' loaded.
      ''' </summary>
      Private Sub DataPortal_Fetch()
         DataPortal_Fetch(New SingleCriteria(Of ProductStructureInfoList, Date?)(Nothing))
      End Sub

      ''' <summary>
      ''' Fills the list with ProductStructureInfo items from [ic].[ProductStructure], with the same
      ''' optional LastModifiedOn filter and the same read-only and notification handling as the
      ''' other lists.
      ''' </summary>
      Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProductStructureInfoList, Date?))
         IsReadOnly = False
         RaiseListChangedEvents = False

         Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = cm.Connection.CreateCommand()
               cmd.CommandType = CommandType.Text
               cmd.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4} ",
                                               "ProductStructureId",
                                               "Code",
                                               "Description",
                                               "IsActive",
                                               "[ic].[ProductStructure]")

               ' The filter is added only when a date is supplied. The trailing space in the base
               ' SELECT keeps the appended WHERE separate from the table name.
               If criteria.Value.HasValue Then
                  cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                  cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
               End If

               Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                  While dr.Read()
                     ' Each row becomes one item. The same reader is reused, and the loop moves it
                     ' to the next row.
                     Add(ProductStructureInfo.GetObject(dr))
                  End While
               End Using
            End Using
         End Using

         IsReadOnly = True
         RaiseListChangedEvents = True
      End Sub

#End Region

   End Class
End Namespace

Namespace Inventory

   ''' <summary>
   ''' Same shape and columns as ProductStructureInfo, but a separate type whose objects are filled
   ''' only by ProductStructureLookupInfoList.
   ''' </summary>
   <Serializable()> _
   Public NotInheritable Class ProductStructureLookupInfo
      Inherits CalvefenReadOnlyBase(Of ProductStructureLookupInfo)


#Region " Business Properties & Methods "

      ''' <summary>
      ''' Unique identifier for produy structure
      ''' </summary>
      Private _Id As Integer

      ''' <summary>
      ''' Unique identifier for produy structure
      ''' </summary>
      Public Overrides ReadOnly Property Id() As Integer
         Get
            Return _Id
         End Get
      End Property

      ''' <summary>
      ''' Code associated with Structure
      ''' </summary>
      Private _code As String
      ''' <summary>
      ''' Code associated with Structure
      ''' </summary>
      Public ReadOnly Property Code() As String
         Get
            Return _code
         End Get
      End Property


      ''' <summary>
      ''' Description of Structure
      ''' </summary>
      Private _description As String
      ''' <summary>
      ''' Description of Structure
      ''' </summary>
      Public ReadOnly Property Description() As String
         Get
            Return _description
         End Get
      End Property

      ''' <summary>
      ''' Is the structure active or not
      ''' </summary>
      Private _isActive As Boolean
      ''' <summary>
      ''' Is the structure active or not
      ''' </summary>
      Public ReadOnly Property IsActive() As Boolean
         Get
            Return _isActive
         End Get
      End Property


#End Region

#Region "Constructors & Fetch"

      Private Sub New()
         ' Prevent direct creation -> Use the Factory Methods
      End Sub

      ''' <summary>
      ''' Called once per row by ProductStructureLookupInfoList. The reader must already be
      ''' positioned on a row.
      ''' </summary>
      Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductStructureLookupInfo
         Return DataPortal.FetchChild(Of ProductStructureLookupInfo)(dr)
      End Function

      ''' <summary>
      ''' Copies the current row into the fields. Column names must match the SELECT in
      ''' ProductStructureLookupInfoList.
      ''' </summary>
      Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
         With dr
            _Id = .GetInteger("ProductStructureId")
            _code = .GetString("Code")
            _description = .GetString("Description")
            _isActive = .GetBoolean("IsActive")
         End With
      End Sub


#End Region

   End Class

End Namespace

Namespace Inventory

   <Serializable()> _
   Public NotInheritable Class ProductStructureLookupInfoList
      Inherits CalvefenReadOnlyListBase(Of ProductStructureLookupInfoList, ProductStructureLookupInfo)


      ''' <summary>
      ''' Repository named "ProductStructure", created per list instance and returned by
      ''' CacheProperities.
      ''' </summary>
      Private _cacheProperties As New CacheRepository("ProductStructure", Nothing)
        ''' <summary>
        ''' Observer/Visitor Pattern for Model Updates
        ''' </summary>
        Friend Overrides ReadOnly Property CacheProperities() As CacheRepository
            Get
                Return _cacheProperties
            End Get
        End Property


#Region "Constructors & Fetch"


      Private Sub New()

      End Sub
      ''' <summary>
      ''' Delegates with an empty date, so no WHERE clause is added and every product structure is
      ''' loaded.
      ''' </summary>
      Private Sub DataPortal_Fetch()
         DataPortal_Fetch(New SingleCriteria(Of ProductStructureLookupInfoList, Date?)(Nothing))
      End Sub

      ''' <summary>
      ''' Builds the same query over [ic].[ProductStructure] as ProductStructureInfoList, but adds
      ''' ProductStructureLookupInfo items.
      ''' </summary>
      Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProductStructureLookupInfoList, Date?))
         IsReadOnly = False
         RaiseListChangedEvents = False

         Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = cm.Connection.CreateCommand()
               cmd.CommandType = CommandType.Text
               cmd.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4} ",
                                               "ProductStructureId",
                                               "Code",
                                               "Description",
                                               "IsActive",
                                               "[ic].[ProductStructure]")

               If criteria.Value.HasValue Then
                  cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                  cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
               End If


               Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                  While dr.Read()
                     Add(ProductStructureLookupInfo.GetObject(dr))
                  End While
               End Using
            End Using
         End Using

         ' Restored only after the reader and connection have been disposed, leaving a locked list
         ' that raises notifications.
         IsReadOnly = True
         RaiseListChangedEvents = True
      End Sub
#End Region

   End Class
End Namespace
