Option Explicit On
Option Strict On

Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace Import

    ''' <summary>
    ''' ImportWizardTemplate
    ''' </summary>
    <Serializable()>
    Public Class ImportWizardTemplate
        Inherits CalvefenGeneralBusinessBase(Of ImportWizardTemplate)
        Implements ILockableObject

#Region "Business Proeprties and Methods"

#Region " Properties "
        'this will store the fully qualified name of the class that uses this template
        'will be filled in on creation
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Read-only; the value is loaded once in DataPortal_Create from GetNextId.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


        ''' <summary>
        ''' Has no public property and is loaded only in DataPortal_Create, with the full type name
        ''' passed to NewObject.
        ''' </summary>
        Private Shared ReadOnly _ImportClassNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("ImportClassName"))

        Private Shared ReadOnly _FileNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FileName)
        ''' <summary>
        ''' Required and at most 256 characters; CheckValidFilename adds a directory and file name
        ''' check at priority 4.
        ''' </summary>
        <Required(),
         StringLength(256)>
        Public Property FileName() As String
            Get
                Return GetProperty(_FileNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_FileNameProperty, value)
            End Set
        End Property

        'this will store the Names of the properties(Fields) to perform Validation on - these will have a one to one match with the Total number 
        'of fields in the Imported object.
        'The text will simply be the identifier for the field name which will be used to display to the user on the wizard and ultimately will match with the 
        'DisplayName attribute set in the import class

        Private Shared ReadOnly _ImportMappings As PropertyInfo(Of ImportColumnMappingList) = RegisterProperty(Of ImportColumnMappingList)(Function(c) c.ImportMappings)

        ''' <summary>
        ''' Can be Nothing, so IsValid tests it before using it.
        ''' </summary>
        Public Property ImportMappings() As ImportColumnMappingList
            Get
                Return GetProperty(_ImportMappings)
            End Get

            Set(ByVal value As ImportColumnMappingList)
                SetProperty(_ImportMappings, value)
            End Set
        End Property


        Private Shared ReadOnly _updateOnly As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UpdateOnly)
        Public Property UpdateOnly() As Boolean
            Get
                Return GetProperty(_updateOnly)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_updateOnly, value)
            End Set
        End Property

        ''' <summary>
        ''' Marks the template as dirty.
        ''' </summary>
        Public Sub SetDirty()
            ' Exposes CSLA's protected MarkDirty so code outside the class can force the template
            ' to count as changed.
            MarkDirty()
        End Sub

        Public Function FileOptionsValid() As Boolean

        End Function

        ''' <summary>
        ''' isValid has to be overriden as the ImportMappings property does not get populated at this point
        ''' and will cause errors if trying to run the default property
        ''' the mapping property will be valdiated at the time it is created.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                ' With no mappings, only the template's own rules decide validity.
                If Not ImportMappings Is Nothing Then
                    Return MyBase.IsValid And ImportMappings.IsValid
                End If
                Return MyBase.IsValid
            End Get
        End Property


        'writes an application log entry against a chosen screen for the template saved event
        Public Sub WriteApplicationLogEntry(ImportType As String)
            ' ImportType selects the screen the entry is logged against.
            Admin.ApplicationLog.WriteImportWizardLogEntry(ImportType)
        End Sub

#End Region

#Region " Validation Rules "
        ''' <summary>
        ''' Adds the business rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The 4 is the CSLA rule priority, so this check runs after any lower-numbered rules
            ' on FileName.
            ValidationRules.AddRule(Of ImportWizardTemplate)(AddressOf CheckValidFilename,
                                               _FileNameProperty, 4)
        End Sub

        Private Shared Function CheckValidFilename(target As ImportWizardTemplate, e As Csla.Validation.RuleArgs) As Boolean

            ' The directory must already exist. Exceptions from the path checks are turned into a
            ' rule message.
            Try
                If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(target.FileName)) Then
                    e.Description = "This directory does not exist"
                    Return False
                End If

                ' A path ending in a separator, such as "C:\Imports\", has no file name and
                ' fails here.
                If String.IsNullOrEmpty(System.IO.Path.GetFileName(target.FileName)) Then
                    e.Description = "File name is not valid"
                    Return False
                End If
            Catch ex As System.Exception
                e.Description = "File name is not valid : " + ex.Message
                Return False
            End Try
            Return True

        End Function

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' when creating the template, save the object in the imported object so that when its reloaded it can be connected with the object
        ''' </summary>
        ''' <param name="ImportClassType">The type of the import class that uses this template.</param>
        Public Shared Function NewObject(ImportClassType As Type) As ImportWizardTemplate
            ' The import class's full name is the create criteria, so the new template stays
            ' linked to that class.
            Return DataPortal.Create(Of ImportWizardTemplate)(New SingleCriteria(Of ImportWizardTemplate, String)(ImportClassType.FullName))

        End Function

        ''' <summary>
        ''' Private, so templates are made through NewObject and the data portal.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
        End Sub



        ''' <summary>
        ''' LoadProperty sets the defaults without running rules or marking properties dirty. New
        ''' templates start with an empty file name and UpdateOnly True.
        ''' </summary>
        Private Sub DataPortal_Create(ByVal criteria As SingleCriteria(Of ImportWizardTemplate, String))

            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ImportClassNameProperty, criteria.Value)
            LoadProperty(_FileNameProperty, "")
            LoadProperty(_updateOnly, True)

            MyBase.DataPortal_Create()
        End Sub


#End Region

#Region "ILockableObject"

        Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
            Get
                Return "Import Wizard"
            End Get
        End Property

        ''' <summary>
        ''' Every template reports lock Id 1 and the same description, so all templates share one
        ''' lock identity.
        ''' </summary>
        Private ReadOnly Property ILockableObjectId As Integer Implements ILockableObject.Id
            Get
                Return 1
            End Get
        End Property

#End Region

#End Region

    End Class

End Namespace
