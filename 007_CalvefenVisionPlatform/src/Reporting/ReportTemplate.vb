' Maintains the report templates offered for one report type: a built-in default template plus the
' stored rows of [core].[ReportTemplate], held as CSLA child objects in a list that tracks which
' template is selected. The list loads the default first and then the stored rows ordered by name.
' When no item comes back selected, the list selects the default. Templates are written through
' merge and delete stored procedures when the parent saves its children, but the default is never
' written and cannot be deleted. A template's TransactionTemplateId is set only when fetching for
' a chosen template, and it limits the usage check that guards deletion.
Imports System.Data.SqlClient

Imports Csla
Imports Csla.Data

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Transaction.Printing
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Reporting

    ''' <summary>
    ''' Editable child object for one template. Default marks the in-memory built-in template, which
    ''' is loaded like the others but skipped by every database write.
    ''' </summary>
    <Serializable()> _
    Public Class ReportTemplate

        Inherits CalvefenBusinessBase(Of ReportTemplate)

        Private Const DELETE_EXCEPTION As String = "Default Report cannot be deleted"

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReportTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ReportType)
        Public Property ReportType() As String
            Get
                Return GetProperty(_ReportTypeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ReportTypeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
        Public Property Name() As String
            Get
                Return GetProperty(_NameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NameProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TemplateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Template)
        Public Property Template() As String
            Get
                Return GetProperty(_TemplateProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TemplateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SelectedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Selected)
        Public Property Selected() As Boolean
            Get
                Return GetProperty(_SelectedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_SelectedProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DefaultProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Default)
        ''' <summary>
        ''' Has no setter: only the fetch and create methods load it, and it is True only for the
        ''' object built by GetDefaultObject.
        ''' </summary>
        Public ReadOnly Property [Default]() As Boolean
            Get
                Return GetProperty(_DefaultProperty)
            End Get
        End Property

        ''' <summary>
        ''' Transaction template whose own link is ignored by CanDeleteRecord. It stays 0 unless
        ''' Child_Fetch received a nonzero ReportTemplateId.
        ''' </summary>
        Private _TransactionTemplateId As Integer = 0
        Friend Property TransactionTemplateId() As Integer
            Get
                Return _TransactionTemplateId
            End Get
            Set(ByVal value As Integer)
                _TransactionTemplateId = value
            End Set
        End Property

        ''' <summary>
        ''' Uses LoadProperty, so the selection is applied without going through the property setter
        ''' or marking the object dirty. Non-default items are left untouched.
        ''' </summary>
        Friend Sub SetDefaultSelected()
            If [Default] Then LoadProperty(_SelectedProperty, True)
        End Sub

        Friend Sub ClearSelection()
            LoadProperty(_SelectedProperty, False)
        End Sub

        ''' <summary>
        ''' Supplies Id as the identity value the base class uses for this object.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return Me.Id
        End Function

        ''' <summary>
        ''' The default check runs first, so a default template fails with a SecurityException
        ''' before any database query is made. Only when both checks pass is the object marked for
        ''' deletion, and Child_DeleteSelf removes the row on save.
        ''' </summary>
        Public Overrides Sub Delete()
            If [Default] Then
                Throw New System.Security.SecurityException(DELETE_EXCEPTION)
            End If

            If Not CanDeleteRecord() Then
                Throw New InvalidOperationException("Cannot delete report template as it is being used in another record")
            End If

            MyBase.Delete()
        End Sub

        ''' <summary>
        ''' Counts transaction templates that reference this template, excluding the one at
        ''' TransactionTemplateId, and allows deletion only at zero. For example, with
        ''' TransactionTemplateId 0, any referencing row with a nonzero TransactionTemplateId blocks
        ''' the delete.
        ''' </summary>
        Function CanDeleteRecord() As Boolean
            'An attempt was made to block the deletion on the screen however this did not work as expected 
            'looks like the graphical entity was not registered for the list or object save logic??
            Return Calvefen.Vision.Platform.Core.Data.ScalarCommand.Execute(Of Integer)("SELECT COUNT(*) FROM [cm].[TransactionTemplate] WHERE ReportTemplateId = @ReportTemplateId AND TransactionTemplateId <> @TransactionTemplateId", New Dictionary(Of String, Object) From {{"@ReportTemplateId", Me.Id}, {"@TransactionTemplateId", TransactionTemplateId}}) = 0
        End Function


        Public Overrides Function ToString() As String
            Return Name
        End Function

        Private Sub New()
            ' Turns off the IEditableObject edit cycle for this object when it is data-bound.
            MyBase.DisableIEditableObject = True
        End Sub

#Region " Factory Methods "

        ''' <summary>
        ''' Builds a template from the current reader row. ReportTemplateId and
        ''' TransactionTemplateId decide how Selected is loaded.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal ReportTemplateId As Integer, ByVal TransactionTemplateId As Integer) As ReportTemplate
            Return DataPortal.FetchChild(Of ReportTemplate)(dr, ReportTemplateId, TransactionTemplateId)
        End Function

        ''' <summary>
        ''' Builds the in-memory default template from the given name, layout text and type.
        ''' </summary>
        Friend Shared Function GetDefaultObject(ByVal Name As String, _
                                                ByVal Template As String, _
                                                ByVal reportType As String, _
                                                ByVal Selected As Boolean) As ReportTemplate
            Return DataPortal.FetchChild(Of ReportTemplate)(Name, Template, reportType, Selected)
        End Function

#End Region

#Region " Data Access "
        ''' <summary>
        ''' Creates an unsaved copy of another template. It is neither default nor selected, so it
        ''' will be written by DoInsertUpdate on save.
        ''' </summary>
        Private Sub Child_Create(ByVal toCopy As ReportTemplate)
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ReportTypeProperty, toCopy.ReportType)
            ' For example, a source named "Invoice" yields "Invoice Copy".
            LoadProperty(_NameProperty, toCopy.Name & " Copy")
            LoadProperty(_TemplateProperty, toCopy.Template)
            LoadProperty(_SelectedProperty, False)
            LoadProperty(_DefaultProperty, False)
        End Sub

        ''' <summary>
        ''' Loads one stored row. A nonzero ReportTemplateId selects by id match, otherwise a
        ''' positive TransactionTemplateId takes the row's stored Selected column.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader, ByVal ReportTemplateId As Integer, ByVal TransactionTemplateId As Integer)
            With dr
                'Load the report template information
                LoadProperty(_IdProperty, .GetInteger("ReportTemplateId"))
                LoadProperty(_ReportTypeProperty, .GetString("ReportType"))
                LoadProperty(_NameProperty, .GetString("Name"))
                LoadProperty(_TemplateProperty, .GetString("Template"))

                'When fetching a particular report template the item is selected if the ReportTemplateId 
                'Otherwise if the TransactionTemplateId is populated then the selected property should be based on the value in the database
                If ReportTemplateId <> 0 Then
                    ' For example, with ReportTemplateId 7, only the row whose Id is 7 becomes
                    ' selected. TransactionTemplateId is kept for the deletion check.
                    LoadProperty(_SelectedProperty, Id = ReportTemplateId)
                    Me.TransactionTemplateId = TransactionTemplateId
                ElseIf TransactionTemplateId > 0 Then
                    ' Reached only when ReportTemplateId is 0. When both ids are 0, Selected is
                    ' left at its initial value.
                    LoadProperty(_SelectedProperty, .GetBoolean("Selected"))
                End If

                ' Stored rows are never the default, so they remain eligible for updates and
                ' deletion.
                LoadProperty(_DefaultProperty, False)
                ' The audit fields come straight from the row and are not part of the registered
                ' properties.
                _CreatedBy = .GetString("CreatedBy")
                _CreationDateTime = .GetDateTime("CreatedOn")
                _LastModifiedBy = .GetString("LastModifiedBy")
                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
            End With
        End Sub

        ''' <summary>
        ''' Default template: Id 0 and Default True, so DoInsertUpdate never persists it and Delete
        ''' refuses it.
        ''' </summary>
        Private Sub Child_Fetch(ByVal Name As String, ByVal Template As String, ByVal reportType As String, ByVal Selected As Boolean)
            LoadProperty(_IdProperty, 0)
            LoadProperty(_ReportTypeProperty, reportType)
            LoadProperty(_NameProperty, Name)
            LoadProperty(_TemplateProperty, Template)
            LoadProperty(_SelectedProperty, Selected)
            LoadProperty(_DefaultProperty, True)
        End Sub

        ''' <summary>
        ''' Removes the row through [core].[deleteReportTemplate], keyed by Id. It runs when a
        ''' deleted child is saved.
        ''' </summary>
        Protected Overrides Sub Child_DeleteSelf()
            Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[core].[deleteReportTemplate]"
                    cmd.Parameters.AddWithValue("@ReportTemplateId", Me.Id)

                    cmd.ExecuteNonQuery()

                End Using
            End Using
        End Sub

        Protected Overrides Sub Child_Insert()
            DoInsertUpdate()
        End Sub

        Protected Overrides Sub Child_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Writes non-default templates through [core].[mergeReportTemplate], then copies the
        ''' returned id and timestamp back into the object.
        ''' </summary>
        Private Sub DoInsertUpdate()
            'If this is a default template then no updates should be made to the database
            If Not [Default] Then
                Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlCommand = cm.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[core].[mergeReportTemplate]"

                        ' Input/output: sends the current Id and receives the stored row's id,
                        ' which replaces Id on a new object.
                        Dim p As SqlParameter = cmd.Parameters.AddWithValue("@ReportTemplateId", Me.Id)
                        p.Direction = ParameterDirection.InputOutput

                        'LastModifiedOn has to be specified otherwise is specified using a table variable in stored procedure.  
                        'It was decided that the application would be responsible for maintaining the LastModifiedOn since it
                        'is the correct approach if a value is supplied by the caller 
                        Dim LastModifiedOn As SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                        ' Sends the local current time and reads back whatever value the procedure
                        ' returns.
                        LastModifiedOn.Direction = ParameterDirection.InputOutput

                        With cmd.Parameters
                            .AddWithValue("@ReportType", Me.ReportType)
                            .AddWithValue("@Name", Me.Name)
                            .AddWithValue("@Template", Me.Template)
                            .AddWithValue("@Selected", Me.Selected)

                            'Audit trail
                            .AddWithValue("@LastModifiedBy", Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal.UserName)
                            .AddWithValue("@ApplicationKey", "Vision453609U")
                        End With

                        cmd.ExecuteNonQuery()

                        'Update the objects id (in the case of an IsNew object)
                        LoadProperty(_IdProperty, CInt(p.Value))
                        ' Takes the returned LastModifiedOn rather than the local time that was
                        ' sent.
                        _LastModifiedDateTime = CDate(LastModifiedOn.Value)
                        _LastModifiedBy = Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal.UserName

                        ' IsNew is still True during the insert, so the creation audit is copied
                        ' from the first save's modification values.
                        If Me.IsNew Then
                            'Update audit trail
                            _CreationDateTime = _LastModifiedDateTime
                            _CreatedBy = _LastModifiedBy
                        End If
                    End Using
                End Using
            End If
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Child list of templates for one report type. The default item always comes first and acts as
    ''' the fallback selection.
    ''' </summary>
    <Serializable()> _
    Public Class ReportTemplateList

        Inherits CalvefenBusinessListBase(Of ReportTemplateList, ReportTemplate)

        Private Function HasSelectedItem() As Boolean
            ' True when any item is selected. Duplicates are not rejected here.
            Return Me.Items.FirstOrDefault(Function(i) i.Selected) IsNot Nothing
        End Function

        ''' <summary>
        ''' Selects the default item and clears every other item. MarkOld True selects the default
        ''' via LoadProperty, which does not mark it dirty. MarkOld False uses the setter instead.
        ''' Non-default items are cleared through the setter in both cases.
        ''' </summary>
        Private Sub SetDefaultAsSelected(Optional ByVal MarkOld As Boolean = False)
            ' List change events are suppressed while items change in bulk and restored
            ' afterwards.
            RaiseListChangedEvents = False
            For Each iTemp As ReportTemplate In Items
                If iTemp.Default Then
                    If MarkOld Then
                        iTemp.SetDefaultSelected()
                    Else
                        iTemp.Selected = True
                    End If
                Else
                    iTemp.Selected = False
                End If
            Next
            RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Keeps the first selected item in list order and clears the selection on every later one.
        ''' For example, if items 2 and 4 are selected, only item 2 remains selected.
        ''' </summary>
        Private Sub ClearMultipleSelections()
            Dim FoundItem As Boolean = False
            
            RaiseListChangedEvents = False
            For Each iTemp As ReportTemplate In Items
                If iTemp.Selected Then
                    If FoundItem Then
                        iTemp.Selected = False
                    Else
                        FoundItem = True
                    End If
                End If

            Next
            RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' Returns the first selected item, falling back to the default via the setter. It returns
        ''' Nothing when nothing is selected and the list has no default item, as with a list from
        ''' NewList.
        ''' </summary>
        Public Function GetSelected() As ReportTemplate
            'Set the default as selected if not selected item found
            If Not HasSelectedItem() Then SetDefaultAsSelected(False)

            Return Me.Items.FirstOrDefault(Function(i) i.Selected)
        End Function

        Public Sub InsertCopy(ByVal toCopy As ReportTemplate)
            ' Appends an unsaved copy built by ReportTemplate.Child_Create.
            Me.Add(DataPortal.CreateChild(Of ReportTemplate)(toCopy))
        End Sub

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Friend Shared Function NewList() As ReportTemplateList
            Return DataPortal.CreateChild(Of ReportTemplateList)()
        End Function

        ''' <summary>
        ''' Loads without a chosen template. TransactionTemplateId Integer.MaxValue is positive, so
        ''' each row takes its stored Selected column, and the default starts unselected.
        ''' </summary>
        Friend Shared Function GetList(ByVal defaultReportName As String, ByVal defaultReportTemplate As String, ByVal reportType As String) As ReportTemplateList
            Return DataPortal.FetchChild(Of ReportTemplateList)(defaultReportName, defaultReportTemplate, reportType, False, 0, Integer.MaxValue)
        End Function

        ''' <summary>
        ''' Loads for a transaction type. The default layout comes from that type's report, and the
        ''' selection follows ReportTemplateId.
        ''' </summary>
        Friend Shared Function GetList(ByVal transactionType As TransactionType, ReportTemplateId As Integer, ByVal TransactionTemplateId As Integer) As ReportTemplateList

            Return DataPortal.FetchChild(Of ReportTemplateList)(transactionType, ReportTemplateId, TransactionTemplateId)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Builds the default template from the transaction type's report. The name is derived from
        ''' the enum member name, the layout from the saved report, and the type from the platform
        ''' type's full name. Loading then continues with UseReportTemplateId True.
        ''' </summary>
        Private Sub Child_Fetch(ByVal transactionType As TransactionType, ByVal ReportTemplateId As Integer, ByVal TransactionTemplateId As Integer)
            Dim xmlRoot As String

            'Query the report and use reflection to get the serialized form
            Dim tpd As TransactionPrintingDefinition = TransactionPrintingDefinition.GetObject(transactionType)
            Dim reportInstance As Object = tpd.GetReportInstance

            ' Without a report instance there is no default layout, and the default item must
            ' always be present.
            If reportInstance Is Nothing Then
                Throw New InvalidProgramException("Unable to create supporting transaction report objects")
            End If

            Using sr As New System.IO.MemoryStream

                ' Calls SaveLayout late-bound, writing the report layout into the memory stream.
                Convert.ToString(CallByName(reportInstance, "SaveLayout", CallType.Method, sr))

                ' Rewinds the stream so the reader reads the layout from its start instead of from
                ' the write position.
                sr.Position = 0

                Using reader As New IO.StreamReader(sr)
                    xmlRoot = reader.ReadToEnd
                End Using
            End Using

            'Queue the report type so that the report can be rendered in the UI
            Child_Fetch(System.Enum.GetName(GetType(TransactionType), transactionType).ToFriendlyName, xmlRoot, tpd.ReportPlatformType.FullName, True, ReportTemplateId, TransactionTemplateId)
        End Sub

        ''' <summary>
        ''' Adds the default item first, so it is present even if the query fails. It is selected
        ''' only when UseReportTemplateId is True and ReportTemplateId is 0 or less. For example,
        ''' (True, 0) selects the default, while (True, 7) leaves it unselected.
        ''' </summary>
        Private Sub Child_Fetch(ByVal defaultReportName As String, ByVal defaultReportTemplate As String, ByVal reportType As String, ByVal UseReportTemplateId As Boolean, ReportTemplateId As Integer, ByVal TransactionTemplateId As Integer)
            RaiseListChangedEvents = False

            'Always add the default report to facilitate catastrophic failure should something go wrong
            Add(ReportTemplate.GetDefaultObject(defaultReportName, defaultReportTemplate, reportType, If(UseReportTemplateId, ReportTemplateId <= 0, False)))

            Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' The table and column names are fixed text. Only the report type is passed as
                    ' a parameter.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ReportType ORDER BY {2}", "[core].[ReportTemplate]", "ReportType", "Name")
                    cmd.Parameters.AddWithValue("@ReportType", reportType)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read
                            ' With UseReportTemplateId True and ReportTemplateId 0, both ids
                            ' become 0, so rows stay unselected. For (True, 7, 5), row 7 is
                            ' selected and keeps TransactionTemplateId 5. With UseReportTemplateId
                            ' False, rows get (0, TransactionTemplateId).
                            Me.Add(ReportTemplate.GetObject(dr, If(UseReportTemplateId, ReportTemplateId, 0), If(UseReportTemplateId AndAlso ReportTemplateId = 0, 0, TransactionTemplateId)))
                        End While

                    End Using
                End Using
            End Using

            'Select the default report if not already selected
            If Not HasSelectedItem() Then SetDefaultAsSelected(True)

            ' Re-enables list change events after the bulk load and the fallback selection.
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
