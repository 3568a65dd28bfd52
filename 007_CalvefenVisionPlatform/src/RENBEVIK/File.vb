' Represents one import file found on disk and records it in the database when saved. FileList
' creates it through NewObject, which passes the full path, business date and store through the
' data portal to Child_Create; Child_Create also assigns an Id from GetNextId. A validation rule
' attached to the file path counts matching rows in the ImportFile table and raises a warning, not
' an error, when one already exists. Insert and update both run the same stored procedure with the
' same values.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient
Imports System.IO
Imports Csla
Imports Csla.Data
Imports Csla.Validation

Imports Calvefen.Vision.Platform.Core

Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace RENBEVIK

    <Serializable()> _
    Public NotInheritable Class File
        Inherits CalvefenGeneralBusinessBase(Of File)

#Region " Business Properties and Methods "


        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _FileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.File)
        Public ReadOnly Property File As String
            Get
                Return GetProperty(_FileProperty)
            End Get
        End Property


        Private Shared ReadOnly _StoreProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Store)
        Public ReadOnly Property Store As String
            Get
                Return GetProperty(_StoreProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns only the name part of the stored full path, so "in\a.xml" gives "a.xml"; this
        ''' short name is what the duplicate check and the save use.
        ''' </summary>
        Public ReadOnly Property FileName As String
            Get
                Return Path.GetFileName(File)
            End Get
        End Property

        Private Shared ReadOnly _BusinessDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.BusinessDate)
        Public ReadOnly Property BusinessDate As Date
            Get
                Return GetProperty(_BusinessDateProperty)
            End Get
        End Property

#End Region


#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The rule is attached to the file path property but compares on name, business date
            ' and store together.
            ValidationRules.AddRule(Of File)(AddressOf WarnOnDuplicate, _FileProperty)
        End Sub

        ''' <summary>
        ''' Table and column names are fixed strings formatted into the SQL text, while every value
        ''' from the object goes in as a parameter. Because FileName drops the folder, two files
        ''' with the same name from different folders on the same date and store count as a match.
        ''' </summary>
        Private Shared Function WarnOnDuplicate(target As File, e As RuleArgs) As Boolean

            Dim nrOfFilesSameNameAndDate = ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT(*) 
                                            FROM {0} 
                                            WHERE {1} = @BusinessDate 
                                              AND {2} = @FileName 
                                              AND {3} = @Store",
                                            "[renbevik].[ImportFile]",
                                            "BusinessDate",
                                            "FileName",
                                            "Store"),
                                            New Dictionary(Of String, Object) From {{"@BusinessDate", target.BusinessDate}, {"@FileName", target.FileName}, {"@Store", target.[Store]}})

            ' Any count above zero triggers the warning, e.g. one earlier row gives 1 and returns
            ' False with Warning severity, so the rule reports but does not mark the object as
            ' failing an Error rule.
            If nrOfFilesSameNameAndDate > 0 Then
                e.Description = "File may have been imported before."
                e.Severity = RuleSeverity.Warning
                Return False
            End If
            Return True

        End Function

#End Region


#Region " Constructors "

        Private Sub New()
            ' prevent direct creation
        End Sub

#End Region


#Region " Data Access "

        Friend Shared Function NewObject(ByVal file As String, ByVal BusinessDate As Date, ByVal Store As String) As File
            Return DataPortal.CreateChild(Of File)(file, BusinessDate, Store)
        End Function

        ''' <summary>
        ''' Values are placed with LoadProperty rather than setters, and the base Child_Create is
        ''' called only after every property is loaded.
        ''' </summary>
        Private Sub Child_Create(ByVal file As String, ByVal BusinessDate As Date, ByVal Store As String)
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_FileProperty, file)
            LoadProperty(_BusinessDateProperty, BusinessDate)
            LoadProperty(_StoreProperty, Store)
            MyBase.Child_Create()
        End Sub

        Protected Overrides Sub Child_Insert()
            DoInsertUpdate()
        End Sub

        Protected Overrides Sub Child_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Shared by insert and update, so both send the short file name, business date and store.
        ''' The connection comes from ConnectionManager for the Platform type, and both it and the
        ''' command are disposed by the Using blocks.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[renbevik].[addImportFile]"

                    With cmd
                        .Parameters.AddWithValue("@FileName", FileName)
                        .Parameters.AddWithValue("@BusinessDate", BusinessDate)
                        .Parameters.AddWithValue("@Store", [Store])
                        .Parameters.Add(New SqlParameter("@ImportFileId", SqlDbType.Int) With {.Direction = ParameterDirection.Output})
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
