' Represents one breakpoint event and the Visual Basic source that runs when it fires, loaded
' either from a stored database row or from reflected EventInfo metadata for an event that has no
' row yet. CreateCode builds a fixed module template from the module, category, event name and
' method signature, and the Code property falls back to that template whenever it holds nothing.
' HasCode treats code as real only when it differs from the template, ignoring tabs, line breaks
' and spaces. DoInsertUpdate saves through the mergeBreakpointEvent stored procedure, but only for
' rows that already exist or events that hold real code.
Imports System.Reflection
Imports System.Text
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin.Breakpoints

    <Serializable()> _
    Public Class BreakpointSolutionEvent
        Inherits CalvefenBusinessBase(Of BreakpointSolutionEvent)

#Region " Properties "

        ''' <summary>
        ''' Holds the database key for stored rows; events built from EventInfo take their value
        ''' from GetNextId instead.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Code)
        Public Property Code() As String
            Get
                ' Reading Code never returns an empty value: a missing or empty field is filled
                ' with the template first, so callers that need the raw stored value must read the
                ' field directly, as HasCode does.
                If Not FieldManager.FieldExists(_CodeProperty) OrElse String.IsNullOrEmpty(GetProperty(_CodeProperty)) Then
                    SetProperty(_CodeProperty, CreateCode())
                End If
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ModuleNameProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.ModuleName)
        Public ReadOnly Property ModuleName() As String
            Get
                Return GetProperty(_ModuleNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _CategoryNameProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.CategoryName)
        Public ReadOnly Property CategoryName() As String
            Get
                Return GetProperty(_CategoryNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _EventNameProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.EventName)
        Public ReadOnly Property EventName() As String
            Get
                Return GetProperty(_EventNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _MethodSignatureProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.MethodSignature)
        Public ReadOnly Property MethodSignature() As String
            Get
                Return GetProperty(_MethodSignatureProperty)
            End Get
        End Property

        ''' <summary>
        ''' Names the source file for this event, for example EventName "OnSave" gives "OnSave.vb";
        ''' the list class uses it as the dictionary key for the code to build.
        ''' </summary>
        Public ReadOnly Property EventFileName() As String
            Get
                Return String.Format("{0}.vb", EventName)
            End Get
        End Property

#End Region

#Region " Methods "

        Public Function HasCode() As Boolean
            ' Reads the raw field rather than Code, because the Code getter would replace an empty
            ' value with the template.
            Return HasCode(CreateCode(), GetProperty(_CodeProperty))
        End Function

        Friend Shared Function HasCode(ByVal BaseCode As String, ByVal Code As String) As Boolean
            ' Blank or whitespace-only code counts as no code, even before comparing it with the
            ' template.
            If String.IsNullOrWhiteSpace(Code) Then
                Return False
            Else
                ' Tabs, CRLF pairs and spaces are removed from both sides before comparing, so a
                ' template that was only re-indented still compares equal and yields False; any
                ' other change yields True.
                Return (BaseCode.Replace(vbTab, "").Replace(vbCrLf, "").Replace(" ", "") <> Code.Replace(vbTab, "").Replace(vbCrLf, "").Replace(" ", ""))
            End If
        End Function

        ''' <summary>
        ''' Puts the code back to the generated template, after which HasCode returns False.
        ''' </summary>
        Public Sub ResetCode()
            Me.Code = CreateCode()
        End Sub

        Private Function CreateCode() As String
            Return CreateCode(Me.ModuleName, Me.CategoryName, Me.EventName, Me.MethodSignature)
        End Function

        ''' <summary>
        ''' Builds the source skeleton line by line; for ModuleName "Sales" and CategoryName
        ''' "Orders" the first line opens namespace Breakpoints.Sales.Orders, and the module is
        ''' named after the event. The template closes the method with End Sub, so MethodSignature
        ''' must open a Sub. Every line except the user code area carries the same trailing marker
        ''' comment.
        ''' </summary>
        Friend Shared Function CreateCode(ByVal ModuleName As String, ByVal CategoryName As String, ByVal EventName As String, ByVal MethodSignature As String) As String
            Dim module1Code As New StringBuilder()
            module1Code.AppendLine(String.Format("Namespace Breakpoints.{0}.{1} 'Do not remove - CALVEFEN", ModuleName, CategoryName))
            module1Code.AppendLine(String.Format("{0}Public Module {1} 'Do not remove - CALVEFEN", vbTab, EventName))
            module1Code.AppendLine(String.Format("{0}{1}{2} 'Do not remove - CALVEFEN", vbTab, vbTab, MethodSignature))
            module1Code.AppendLine(String.Format("{0}{1}{2}Try 'Do not remove - CALVEFEN", vbTab, vbTab, vbTab))
            module1Code.AppendLine(String.Format("{0}{1}{2}{3}'Enter your code below - CALVEFEN", vbTab, vbTab, vbTab, vbTab))
            ' Four tabs and nothing else: this empty line inside the Try block is where the user's
            ' code goes.
            module1Code.AppendLine(String.Format("{0}{1}{2}{3}", vbTab, vbTab, vbTab, vbTab))
            module1Code.AppendLine(String.Format("{0}{1}{2}Catch ex As System.Exception 'Do not remove - CALVEFEN", vbTab, vbTab, vbTab))
            ' Any exception from the user's code is wrapped in a BreakpointException whose type
            ' name is written out in full, so the generated source does not depend on Imports.
            module1Code.AppendLine(String.Format("{0}{1}{2}{3}Throw New {4}(""Invalid breakpoint code error"", ex) 'Do not remove - CALVEFEN", vbTab, vbTab, vbTab, vbTab, GetType(BreakpointException).FullName))
            module1Code.AppendLine(String.Format("{0}{1}{2}Finally 'Do not remove - CALVEFEN", vbTab, vbTab, vbTab))
            module1Code.AppendLine(String.Format("{0}{1}{2}End Try 'Do not remove - CALVEFEN", vbTab, vbTab, vbTab))
            module1Code.AppendLine(String.Format("{0}{1}End Sub 'Do not remove - CALVEFEN", vbTab, vbTab))
            module1Code.AppendLine(String.Format("{0}End Module 'Do not remove - CALVEFEN", vbTab))
            module1Code.AppendLine("End Namespace 'Do not remove - CALVEFEN")
            Return module1Code.ToString()
        End Function

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region " Constructors "

        ''' <summary>
        ''' The private constructor means instances come only from the factory methods through the
        ''' data portal.
        ''' </summary>
        Private Sub New()
            DisableIEditableObject = True
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Reads a stored event row from the reader's current position.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As BreakpointSolutionEvent
            Return DataPortal.FetchChild(Of BreakpointSolutionEvent)(dr)
        End Function

        ''' <summary>
        ''' Builds an unsaved event from reflected event metadata; the list uses this for events
        ''' that have no stored row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal ModuleName As String, ByVal CategoryName As String, ByVal eventInfo As EventInfo) As BreakpointSolutionEvent
            Return DataPortal.FetchChild(Of BreakpointSolutionEvent)(ModuleName, CategoryName, eventInfo)
        End Function

        Private Overloads Sub Child_Fetch(ByVal ModuleName As String, ByVal CategoryName As String, ByVal eventInfo As EventInfo)
            ' No code is loaded here, so the Code getter will supply the template; the event
            ' starts active.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ModuleNameProperty, ModuleName)
            LoadProperty(_CategoryNameProperty, CategoryName)
            LoadProperty(_EventNameProperty, eventInfo.Name)
            LoadProperty(_MethodSignatureProperty, BreakpointHelper.GetMethodSignature(eventInfo))
            LoadProperty(_ActiveProperty, True)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("BreakpointEventId"))

                LoadProperty(_ModuleNameProperty, .GetString("ModuleName"))
                LoadProperty(_CategoryNameProperty, .GetString("CategoryName"))
                LoadProperty(_EventNameProperty, .GetString("EventName"))
                ' The signature is not stored; it is rebuilt from the three names, so those names
                ' must be loaded first. The list discards rows for which this returns an empty
                ' string.
                LoadProperty(_MethodSignatureProperty, BreakpointHelper.GetMethodSignature(ModuleName, CategoryName, EventName))

                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                _CreatedBy = .GetString("CreatedBy")
                _CreationDateTime = .GetDateTime("CreatedOn")
                _LastModifiedBy = .GetString("LastModifiedBy")
                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
            End With
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' New events cannot be inserted through the data portal; both stored and reflected events
        ''' are saved through Child_Update.
        ''' </summary>
        Private Overloads Sub Child_Insert()
            Throw New InvalidOperationException("Not allowed to insert new breakpoint events")
        End Sub

        Private Overloads Sub Child_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Deleting is refused, so events can only be deactivated through Active or have their code
        ''' reset.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf()
            Throw New InvalidOperationException("Not allowed to delete breakpoint events")
        End Sub

        Private Sub DoInsertUpdate()
            ' An event that has never been stored and still holds only the template is skipped, so
            ' unused events get no database row.
            If Me.Id > 0 OrElse HasCode() Then
                Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[admin].[mergeBreakpointEvent]"

                        ' The key and audit date are sent in both directions: the procedure
                        ' returns the key it used and the modification time it recorded.
                        Dim outputId As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@BreakpointEventId", Me.Id)
                        outputId.Direction = ParameterDirection.InputOutput
                        Dim outputAuditDate As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                        outputAuditDate.Direction = ParameterDirection.InputOutput


                        With cmd.Parameters
                            .AddWithValue("@ModuleName", Me.ModuleName)
                            .AddWithValue("@CategoryName", Me.CategoryName)
                            .AddWithValue("@EventName", Me.EventName)
                            ' Code equal to the template is stored as an empty string, which the
                            ' Code getter turns back into the template on the next load.
                            .AddWithValue("@Code", If(HasCode(), Me.Code, String.Empty))
                            .AddWithValue("@IsActive", Me.Active)

                            .AddWithValue("@LastModifiedBy", Platform.Security.Principal.CurrentPrincipal.UserName)
                            .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        End With

                        cmd.ExecuteNonQuery()

                        _LastModifiedDateTime = CType(outputAuditDate.Value, DateTime)
                        _LastModifiedBy = Platform.Security.Principal.CurrentPrincipal.UserName
                        ' Id still holds the value sent in, so a value of zero or less marks a
                        ' first save, and the creation audit fields are copied from the
                        ' modification fields.
                        If Me.Id <= 0 Then
                            _CreationDateTime = _LastModifiedDateTime
                            _CreatedBy = _LastModifiedBy
                        End If

                        ' The log action must be chosen before the returned key replaces Id,
                        ' because after that Id no longer shows whether this was the first save.
                        Dim logAction As ApplicationLogAction = If(Me.Id <= 0, ApplicationLogAction.Add, ApplicationLogAction.Modify)
                        LoadProperty(_IdProperty, DirectCast(outputId.Value, Int32))
                        ApplicationLog.WriteEntry(Me.Id, Me.GetType, logAction)
                    End Using
                End Using
            End If
        End Sub

#End Region

    End Class

End Namespace
