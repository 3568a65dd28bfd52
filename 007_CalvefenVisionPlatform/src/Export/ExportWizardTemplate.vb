' Holds one saved export wizard setup: format, target file, grid layout and a description that
' lets it be reused. It persists that setup to the cm.ExportTemplate table through the CSLA data
' portal. NewObject creates a blank template tied to an export class, and DataPortal_Fetch loads
' one by Id. A save routes DataPortal_Insert and DataPortal_Update through DoInsertUpdate, whose
' behaviour depends on SaveTemplateOptions. The same option also drives the description uniqueness
' rule. A fetched template starts as DoNotSave, so the caller must pick a save option before a
' save writes anything.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports System.Data.SqlClient
Imports System.IO

Namespace Export
<Serializable()> _
Partial Public Class ExportWizardTemplate : Inherits CalvefenGeneralBusinessBase(Of ExportWizardTemplate)

#Region " Visible Fields "

    ''' <summary>
    ''' Id is read-only to callers and is filled only through LoadProperty, either from GetNextId on
    ''' create or save-as-new, or from the ExportTemplateId column on fetch.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of System.Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Int32
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of System.String) = RegisterProperty(Of String)(Function(c) c.Description)
    ''' <summary>
    ''' Gets and sets the template description.
    ''' </summary>
    <StringLength(100)> _
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_DescriptionProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' This property has no public accessor and is set only through LoadProperty: from the export
    ''' type's full name on create, or from the ExportClass column on fetch. DoInsertUpdate writes
    ''' it back unchanged.
    ''' </summary>
    Private Shared ReadOnly _ExportClassNameProperty As PropertyInfo(Of String) = RegisterProperty(Of System.String)(New PropertyInfo(Of String)("ExportClassName"))

    Private Shared ReadOnly _ExportFormatProperty As PropertyInfo(Of ExportType) = RegisterProperty(Of ExportType)(Function(c) c.ExportFormat)
    Public Property ExportFormat() As ExportType
        Get
            Return GetProperty(_ExportFormatProperty)
        End Get
        Set(ByVal Value As ExportType)
            ' A new format clears the file name, because a name picked for one format is not
            ' carried over to another. LoadProperty clears it without running FileName's rules or
            ' marking the object dirty. SetProperty then marks the object dirty for the format
            ' change.
            If Not ExportFormat.Equals(Value) Then
                LoadProperty(_FileNameProperty, "")
                SetProperty(_ExportFormatProperty, Value)
            End If
        End Set
    End Property


    Private Shared ReadOnly _FileNameProperty As PropertyInfo(Of System.String) = RegisterProperty(Of String)(Function(c) c.FileName)
    <StringLength(256)> _
    <Required()> _
    Public Property FileName() As String
        Get
            Return GetProperty(_FileNameProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_FileNameProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _OpenOnExitProperty As PropertyInfo(Of System.Boolean) = RegisterProperty(Of Boolean)(Function(c) c.OpenOnExit)

    Public Property OpenOnExit() As Boolean
        Get
            ' In cloud mode this always reads False, whatever is stored. DoInsertUpdate saves
            ' through this getter, so a template saved in cloud mode stores False.
            If UserDefaultManager.CloudMode Then Return False
            Return GetProperty(_OpenOnExitProperty)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(_OpenOnExitProperty, Value)
        End Set
    End Property


    Private Shared ReadOnly _SaveTemplateOptionsProperty As PropertyInfo(Of ExportTemplateSaveOptions) = RegisterProperty(Of ExportTemplateSaveOptions)(Function(c) c.SaveTemplateOptions)

    ''' <summary>
    ''' Whether or not the template should be saved
    ''' </summary>
    Public Property SaveTemplateOptions As ExportTemplateSaveOptions
        Get
            Return GetProperty(_SaveTemplateOptionsProperty)
        End Get
        Set(ByVal value As ExportTemplateSaveOptions)
            SetProperty(_SaveTemplateOptionsProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SaveFileOptionsProperty As PropertyInfo(Of ExportFileSaveOptions) = RegisterProperty(Of ExportFileSaveOptions)(Function(c) c.SaveFileOptions)

    Public Property SaveFileOptions As ExportFileSaveOptions
        Get
            Return GetProperty(_SaveFileOptionsProperty)
        End Get
        Set(ByVal value As ExportFileSaveOptions)
            SetProperty(_SaveFileOptionsProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _ExportGridLayoutProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.ExportGridLayout)

    Public Property ExportGridLayout() As Byte()
        Get
            Return GetProperty(_ExportGridLayoutProperty)
        End Get
        Set(ByVal value() As Byte)
            SetProperty(_ExportGridLayoutProperty, value)
        End Set
    End Property

#End Region

#Region " Methods "
    ''' <summary>
    ''' Lets code outside the class force the dirty flag, so a later save still goes through the
    ''' data portal when nothing was changed through a property setter.
    ''' </summary>
    Public Sub SetDirty()
        MarkDirty()
    End Sub

    Public Function FileOptionsValid() As Boolean

    End Function

    ''' <summary>
    ''' Adds the rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' The description check queries the database. It is registered against Description, so it
        ' runs whenever Description changes.
        ValidationRules.AddRule(Of ExportWizardTemplate)(AddressOf CheckValidDescription, _DescriptionProperty, 5)

        ValidationRules.AddRule(Of ExportWizardTemplate)(AddressOf CheckValidFilename, _FileNameProperty, 4)

        'to ensure description is validated when changing the savetemplateoptions
        ValidationRules.AddDependentProperty(_SaveTemplateOptionsProperty, _DescriptionProperty)
    End Sub

    ''' <summary>
    ''' Checks that the folder part of FileName exists and that a file name follows it. For example,
    ''' "C:\Exports\" passes the folder test, but Path.GetFileName returns "", so it fails with
    ''' "File name is not valid".
    ''' </summary>
    Private Shared Function CheckValidFilename(ByVal target As ExportWizardTemplate, ByVal e As RuleArgs) As Boolean

        Try
            ' A null FileName gives a null directory, which Directory.Exists reports as missing.
            ' Paths the Path methods reject throw instead, and the Catch turns that into a rule
            ' failure.
            If Not Directory.Exists(Path.GetDirectoryName(target.FileName)) Then
                e.Description = "This directory does not exist"
                Return False
            End If

            If String.IsNullOrEmpty(Path.GetFileName(target.FileName)) Then
                e.Description = "File name is not valid"
                Return False
            End If
        Catch ex As System.Exception
            e.Description = "File name is not valid : " & ex.Message
            Return False
        End Try

        Return True
    End Function

    Private Shared Function CheckValidDescription(ByVal target As ExportWizardTemplate, ByVal e As RuleArgs) As Boolean
        ' A template that will not be stored needs no description, so blank and duplicate
        ' descriptions are both allowed.
        If target.SaveTemplateOptions = ExportTemplateSaveOptions.DoNotSave Then Return True

        If String.IsNullOrEmpty(target.Description) Then
            e.Description = "Template description can not be blank"
            Return False
        End If

        Dim parameters As New Dictionary(Of String, Object)

        parameters.Add("@ExportTemplateId", target.Id)
        parameters.Add("@Description", target.Description)

        Dim sql As String = ""
        ' Save excludes the template's own Id, so re-saving template 7 under its current
        ' description counts 0 and passes. SaveAsNewTemplate counts every row, because the saved
        ' copy gets a fresh Id; the same description then counts 1 and fails.
        Select Case target.SaveTemplateOptions
            Case ExportTemplateSaveOptions.Save
                sql = String.Format("SELECT COUNT({0}) FROM {1} WHERE {2} = @Description AND {0} <> @ExportTemplateId", "ExportTemplateID", "cm.ExportTemplate", "Description")
            Case ExportTemplateSaveOptions.SaveAsNewTemplate
                sql = String.Format("SELECT COUNT({0}) FROM {1} WHERE {2} = @Description", "ExportTemplateID", "cm.ExportTemplate", "Description")
            Case ExportTemplateSaveOptions.DoNotSave
                Return True
        End Select

        If ScalarCommand.Execute(Of System.Int32)(sql, parameters) > 0 Then
            e.Description = "There is already a Template with this description"
            Return False
        End If

        Return True

    End Function
#End Region

#Region " Factory Methods "

    Private Sub New()
        ' require use of factory methods
    End Sub

    Public Shared Function NewObject(ExportClassType As Type) As ExportWizardTemplate
        ' The criteria carries the export type's full name. ExportWizardTemplateInfoList.GetList
        ' filters on this same value in the ExportClass column.
        Return DataPortal.Create(Of ExportWizardTemplate)(New SingleCriteria(Of ExportWizardTemplate, String)(ExportClassType.FullName))
    End Function

    Private Overloads Sub DataPortal_Create(criteria As SingleCriteria(Of ExportWizardTemplate, String))

        ' New templates default to Excel 2007 output, opening on exit, overwriting an existing
        ' file and not saving the template. The user must supply FileName and Description before
        ' the rules pass.
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_DescriptionProperty, "")
        LoadProperty(_ExportClassNameProperty, criteria.Value)
        LoadProperty(_ExportFormatProperty, ExportType.MicrosoftExcel2007)
        LoadProperty(_FileNameProperty, "")
        LoadProperty(_OpenOnExitProperty, True)
        LoadProperty(_SaveTemplateOptionsProperty, ExportTemplateSaveOptions.DoNotSave)
        LoadProperty(_SaveFileOptionsProperty, ExportFileSaveOptions.OverwriteIfExists)

        MyBase.DataPortal_Create()
    End Sub


    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ExportWizardTemplate, Integer))
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}, {4}, {5}, {6}, {7} FROM {8} WHERE {0} = @ExportTemplateId", _
                                                "ExportTemplateId", _
                                                "Description", _
                                                "ExportClass", _
                                                "ExportFormat", _
                                                "FileName", _
                                                "OpenOnExit", _
                                                "ExportOptions", _
                                                "ExportGridLayout", _
                                                "[cm].[ExportTemplate]")
                cmd.Parameters.AddWithValue("@ExportTemplateId", criteria.Value)

                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                    ' Each row read overwrites the previous values, so if several rows matched,
                    ' the last one would win. Zero rows leave the defaults of a fresh instance.
                    While edr.Read()
                        LoadProperty(_IdProperty, edr.GetInteger("ExportTemplateId"))
                        LoadProperty(_DescriptionProperty, edr.GetString("Description"))
                        LoadProperty(_ExportClassNameProperty, edr.GetString("ExportClass"))
                        LoadProperty(_ExportFormatProperty, CType(edr.GetInteger("ExportFormat"), ExportType))
                        LoadProperty(_FileNameProperty, edr.GetString("FileName"))
                        LoadProperty(_OpenOnExitProperty, edr.GetBoolean("OpenOnExit"))
                        ' The save option is not stored, so every fetched template starts as
                        ' DoNotSave. This also switches off the description rule until the caller
                        ' chooses Save or SaveAsNewTemplate.
                        LoadProperty(_SaveTemplateOptionsProperty, ExportTemplateSaveOptions.DoNotSave)
                        LoadProperty(_SaveFileOptionsProperty, CType(edr.GetInteger("ExportOptions"), ExportFileSaveOptions))
                        LoadProperty(_ExportGridLayoutProperty, CType(edr.GetValue("ExportGridLayout"), Byte()))

                    End While
                End Using
            End Using
        End Using

    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
        ' Insert and update share one path, because the merge procedure both creates and updates
        ' rows. TransactionScope wraps each call.
        DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()
        DoInsertUpdate()
    End Sub
    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of ExportWizardTemplate, Integer))

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cm].[deleteExportWizardTemplate]"
                cmd.Parameters.AddWithValue("@ExportTemplateID", criteria.Value)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate()
        Select Case SaveTemplateOptions
            ' DoNotSave writes nothing, yet the data portal still finishes the save as usual.
            Case ExportTemplateSaveOptions.DoNotSave

            Case ExportTemplateSaveOptions.SaveAsNewTemplate
                ' A fresh Id and MarkNew turn this instance into a separate template, so the merge
                ' inserts a copy instead of overwriting the fetched row. GoTo then jumps into the
                ' shared save code below.
                LoadProperty(_IdProperty, GetNextId)
                MarkNew()
                GoTo SaveTemplate
            Case Else
SaveTemplate:
                Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlCommand = ctx.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[cm].[mergeExportWizardTemplate]"

                        With cmd
                            .Parameters.AddWithValue("@ExportTemplateID", Id).Direction = ParameterDirection.InputOutput
                            .Parameters.AddWithValue("@Description", Description)
                            .Parameters.AddWithValue("@ExportClass", ReadProperty(_ExportClassNameProperty))
                            .Parameters.AddWithValue("@ExportFormat", ExportFormat)
                            .Parameters.AddWithValue("@FileName", FileName)
                            .Parameters.AddWithValue("@OpenOnExit", OpenOnExit)
                            .Parameters.AddWithValue("@ExportOptions", SaveFileOptions)
                            .Parameters.AddWithValue("@ExportGridLayout", ExportGridLayout)

                            .ExecuteNonQuery()
                        End With
                    End Using
                End Using
        End Select
    End Sub


#End Region

End Class
End Namespace
