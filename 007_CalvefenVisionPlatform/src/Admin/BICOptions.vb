' Edits one stored setting, the BIC repository folder path, kept as a key/value row in the common
' database's system options table. GetObject fetches that row by its fixed key and checks the
' validation rules against the loaded value. Saving sends the key and the current path to one
' stored procedure, for both new and existing objects. The path is required and must name an
' existing directory in which a file can be created.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports System.IO
Imports Csla

Namespace Admin

<Serializable()> _
Public Class BICOptions
    Inherits CalvefenGeneralBusinessBase(Of BICOptions)

  ''' <summary>
  ''' Id does not read this property and always returns 0, because the object stands for one fixed
  ''' option key.
  ''' </summary>
  Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

  Private Shared ReadOnly _RepositoryPathProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.RepositoryPath)
  <Required()>
  Public Property RepositoryPath() As String
    Get
      Return GetProperty(_RepositoryPathProperty)
    End Get
    Set(ByVal value As String)
      SetProperty(_RepositoryPathProperty, value)
    End Set
  End Property

  Public Overrides ReadOnly Property Id As Integer
    Get
      Return 0
    End Get
  End Property

  ''' <summary>
  ''' Returning True switches off the base class security checks for this object.
  ''' </summary>
  Protected Overrides ReadOnly Property BypassSecurityChecks() As Boolean
    Get
      Return True
    End Get
  End Property

#Region "Validation"

  Protected Overrides Sub AddBusinessRules()
    MyBase.AddBusinessRules()
    ' The directory check is added on top of whatever rules the base class registers.
    ValidationRules.AddRule(Of BICOptions)(AddressOf ValidDirectory, _RepositoryPathProperty)
  End Sub

  Private Shared Function ValidDirectory(ByVal target As BICOptions, e As Csla.Validation.RuleArgs) As Boolean
    Dim IsValid As Boolean
    ' Unless the rule state is All, the check passes without touching the file system.
    If target.RuleState <> ValidationRuleState.All Then
      IsValid = True
    Else
      Try
        If Not Directory.Exists(target.RepositoryPath) Then
          e.Description = "Directory does not exist."
          IsValid = False
        Else
          Try
            ' Write access is probed by creating a uniquely named file with a 1-byte buffer that
            ' is deleted on close, so nothing is left behind. An IO or permission failure is
            ' reported as access denied.
            Using System.IO.File.Create(System.IO.Path.Combine(target.RepositoryPath, Guid.NewGuid.ToString), 1, System.IO.FileOptions.DeleteOnClose)
              IsValid = True
            End Using
          Catch ioEx As System.IO.IOException
            e.Description = String.Format("Access to path {0} is denied.", target.RepositoryPath)
            IsValid = False
          Catch unauthorized As System.UnauthorizedAccessException
            e.Description = String.Format("Access to path {0} is denied.", target.RepositoryPath)
            IsValid = False
          End Try
        End If
      Catch argEx As ArgumentException
        ' An argument exception from the path calls is reported with its own message.
        e.Description = argEx.Message
        IsValid = False
      End Try
    End If
    Return IsValid
  End Function

#End Region

#Region "Factory Methods"

  Public Shared Function GetObject() As BICOptions
    Return DataPortal.Fetch(Of BICOptions)()
   
  End Function

  Private Sub New()
    MyBase.New()
  End Sub

#End Region

#Region "Data Access"

  Protected Sub DataPortal_Fetch()
    Using cm = Core.Data.ConnectionManager.GetCommonManager
      Using cmd = cm.Connection.CreateCommand

        'set the command
        cmd.CommandType = CommandType.Text
        ' Only the key value is a parameter; the table and column names come from BIC_OPTIONS
        ' constants.
        cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = {2}", BIC_OPTIONS.TABLES.SYSTEM_OPTIONS.TABLE_NAME, BIC_OPTIONS.TABLES.SYSTEM_OPTIONS.FIELDS.OPTION_KEY, _
                                        "@OptionKey")

        'Add Parameters n VALUES 
        cmd.Parameters.AddWithValue("@OptionKey", BIC_OPTIONS.BIC_REPOSITORY_PATH)
        Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
          ' If no row exists, the path stays unset and the rules are not rechecked here.
          If dr.Read Then
            With dr
              LoadProperty(_RepositoryPathProperty, .GetString(BIC_OPTIONS.TABLES.SYSTEM_OPTIONS.FIELDS.OPTION_VALUE))
            End With
            ' LoadProperty does not run rules, so they are checked explicitly here. This flags a
            ' stored path that no longer exists or can no longer be written to.
            ValidationRules.CheckRules()
          End If
        End Using

      End Using
    End Using
  End Sub

  Protected Overrides Sub DataPortal_Insert()
    DoInsertUpdate()
  End Sub

  Protected Overrides Sub DataPortal_Update()
    DoInsertUpdate()
  End Sub

  ''' <summary>
  ''' Insert and update share this one call. The procedure receives the option key and the current
  ''' path, and the database decides whether the row already exists.
  ''' </summary>
  Private Sub DoInsertUpdate()
    Using cm = Core.Data.ConnectionManager.GetCommonManager
      Using cmd = cm.Connection.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = BIC_OPTIONS.STORED_PROCS.MERGE_SYSTEM_OPTIONS.ROUTINE_NAME
        With cmd
          .Parameters.AddWithValue(BIC_OPTIONS.STORED_PROCS.MERGE_SYSTEM_OPTIONS.PARAMETERS.OPTION_KEY, BIC_OPTIONS.BIC_REPOSITORY_PATH)
          .Parameters.AddWithValue(BIC_OPTIONS.STORED_PROCS.MERGE_SYSTEM_OPTIONS.PARAMETERS.OPTION_VALUE, RepositoryPath)
          .ExecuteNonQuery()
        End With
      End Using
    End Using


  End Sub

#End Region

End Class

End Namespace
