' Wraps an assembly file, stored as its file name and raw bytes, so it can be saved to and read
' from the database and loaded back as a Reflection Assembly. NewObject reads a file from disk,
' Child_Fetch reads a stored row, and the data portal's insert, update and delete calls go to the
' merge and delete stored procedures. The Assembly property loads lazily. It first reuses an
' assembly already loaded in the current AppDomain whose manifest module has the same file name.
' Otherwise it clears the design-time cache, writes the bytes into a new GUID-named folder there
' and loads the assembly from that path.
Imports System.Reflection
Imports System.IO
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin.Breakpoints

    <Serializable()> _
    Public Class BreakpointSolutionReference
        Inherits CalvefenBusinessBase(Of BreakpointSolutionReference)

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds only the file name with extension, never the full path, because Child_Create
        ''' strips the directory.
        ''' </summary>
        Private Shared ReadOnly _AssemblyFileNameProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.AssemblyFileName)
        Public ReadOnly Property AssemblyFileName() As String
            Get
                Return GetProperty(_AssemblyFileNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Drops the extension, so "Rules.dll" gives "Rules".
        ''' </summary>
        Public ReadOnly Property AssemblyName() As String
            Get
                Return Path.GetFileNameWithoutExtension(AssemblyFileName)
            End Get
        End Property

        Private Shared ReadOnly _AssemblyInBytesProperty As PropertyInfo(Of Byte()) = _
        RegisterProperty(Of Byte())(Function(c) c.AssemblyInBytes)
        Public ReadOnly Property AssemblyInBytes() As Byte()
            Get
                Return GetProperty(_AssemblyInBytesProperty)
            End Get
        End Property

        ''' <summary>
        ''' A loaded Assembly is not serialized with the object; after deserialization the field is
        ''' Nothing and the getter loads it again from AssemblyInBytes.
        ''' </summary>
        <NonSerialized()> _
        Private _Assembly As Assembly = Nothing
        Public ReadOnly Property Assembly() As Assembly
            Get
                ' The first read loads the assembly and later reads return the cached instance, so
                ' the cache clearing and file writing happen at most once per instance.
                If _Assembly Is Nothing Then
                    _Assembly = LoadAssembly()
                End If
                Return _Assembly
            End Get
        End Property

        Private Function LoadAssembly() As Assembly
            'first check to see if the assembly is loaded in the current domain
            'if it is return that version rather than building a new one
            If AppDomain.CurrentDomain.GetAssemblies.Any(Function(obj) obj.ManifestModule.Name = AssemblyFileName) Then
                ' Matches on the manifest module's file name, so any loaded assembly with the same
                ' file name is returned even if its bytes differ from AssemblyInBytes.
                Return AppDomain.CurrentDomain.GetAssemblies.First(Function(obj) obj.ManifestModule.Name = AssemblyFileName)
            End If

            'clear the current assembly in the cache
            BreakpointHelper.DeleteDirectoryContents(BreakpointHelper.DesigntimeDirectoryCache)

            'save the assembly to the location
            Dim AssemblyFolder As String = Path.Combine(BreakpointHelper.DesigntimeDirectoryCache, Guid.NewGuid.ToString)
            ' Each load writes into its own GUID-named folder, so the new file never shares a path
            ' with an earlier copy.
            IO.Directory.CreateDirectory(AssemblyFolder)
            Dim AssemblyFullName As String = Path.Combine(AssemblyFolder, AssemblyFileName)
            File.WriteAllBytes(AssemblyFullName, AssemblyInBytes)

            'now read the progam location in and load assembly form it
            Return System.Reflection.Assembly.LoadFrom(AssemblyFullName)
        End Function

        ''' <summary>
        ''' Goes through the Assembly property, so calling it can trigger the load described above.
        ''' </summary>
        Public Function GetAssemblyName() As AssemblyName
            Return Assembly.GetName
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' The private constructor leaves creation to the NewObject and GetObject factories through
        ''' the data portal.
        ''' </summary>
        Private Sub New()
            DisableIEditableObject = True
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As BreakpointSolutionReference
            Return DataPortal.FetchChild(Of BreakpointSolutionReference)(dr)
        End Function

        ''' <summary>
        ''' Expects a full path to an existing file; the bytes are read once, at creation, so later
        ''' changes to that file are not seen.
        ''' </summary>
        Friend Shared Function NewObject(ByVal FullAssemblyFileName As String) As BreakpointSolutionReference
            Return DataPortal.CreateChild(Of BreakpointSolutionReference)(FullAssemblyFileName)
        End Function


        ''' <summary>
        ''' Loads the key from GetNextId, the file name without its directory and the whole file
        ''' content, then runs the parameterless Child_Create.
        ''' </summary>
        Protected Overloads Sub Child_Create(ByVal FullAssemblyFileName As String)
            LoadProperty(Of Integer)(_IdProperty, GetNextId())
            LoadProperty(Of String)(_AssemblyFileNameProperty, Path.GetFileName(FullAssemblyFileName))
            LoadProperty(Of Byte())(_AssemblyInBytesProperty, File.ReadAllBytes(FullAssemblyFileName))

            Child_Create()
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(Of Integer)(_IdProperty, .GetInteger("BreakpointReferenceId"))
                LoadProperty(Of String)(_AssemblyFileNameProperty, .GetString("AssemblyFileName"))
                ' The raw column value is cast straight to a byte array.
                LoadProperty(Of Byte())(_AssemblyInBytesProperty, DirectCast(.GetValue("Assembly"), Byte()))

                _CreatedBy = .GetString("CreatedBy")
                _CreationDateTime = .GetDateTime("CreatedOn")
                _LastModifiedBy = .GetString("LastModifiedBy")
                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
            End With
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Insert()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' The parent key passed in is not used; insert and update run the same merge procedure.
        ''' </summary>
        Private Overloads Sub Child_Update(ByVal parentId As Integer)
            DoInsertUpdate()
        End Sub

        Private Overloads Sub Child_DeleteSelf()
            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[deleteBreakpointReference]"

                    ' Reads the key through ReadProperty rather than the public Id property.
                    cmd.Parameters.AddWithValue("@BreakpointReferenceId", Me.ReadProperty(_IdProperty))

                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate()
            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[mergeBreakpointReference]"

                    ' The key and audit date go in both directions; the procedure returns the key
                    ' it used and the modification time it recorded.
                    Dim outputId As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@BreakpointReferenceId", Me.Id)
                    outputId.Direction = ParameterDirection.InputOutput
                    Dim outputAuditDate As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    outputAuditDate.Direction = ParameterDirection.InputOutput

                    With cmd.Parameters
                        .AddWithValue("@AssemblyFileName", Me.AssemblyFileName)
                        .AddWithValue("@Assembly", Me.AssemblyInBytes)

                        .AddWithValue("@LastModifiedBy", Platform.Security.Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With

                    cmd.ExecuteNonQuery()

                    ' The returned key is loaded before the audit fields, so the log entry below
                    ' is written against the stored key.
                    LoadProperty(_IdProperty, DirectCast(outputId.Value, Int32))
                    _LastModifiedDateTime = CType(outputAuditDate.Value, DateTime)
                    _LastModifiedBy = Platform.Security.Principal.CurrentPrincipal.UserName
                    ' IsNew is still True during an insert at this point, so a new reference gets
                    ' its creation audit fields and is logged as Add; an update is logged as
                    ' Modify.
                    If Me.IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                    ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, ApplicationLogAction.Add, ApplicationLogAction.Modify))
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
