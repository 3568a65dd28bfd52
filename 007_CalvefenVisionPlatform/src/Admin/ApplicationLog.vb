' Records audit entries in the platform application log through the
' [admin].[addApplicationLogEntry] stored procedure. There are three kinds of entry: an action on
' one object, a change-log clear, and an import-wizard run. The public wrappers forward each kind
' to a WriteEntry overload. Every entry also carries the acting application user, the machine
' name, the Windows domain and user, and the application file version, so callers supply only what
' identifies the object or event. The object-based overload runs its own command on a platform
' connection, while the other two build a parameter dictionary and hand it to ScalarCommand.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin

Public Class ApplicationLog

    Public Shared Sub WriteEntry(ByVal sourceId As Integer, ByVal sourceType As Type, ByVal action As Enumerations.ApplicationLogAction)

        ' The type's short Name becomes the stored object type description, e.g. a type named
        ' Customer is logged as "Customer" next to its full name.
        ApplicationLog.WriteEntry(sourceId, sourceType, sourceType.Name, action)

    End Sub

    Public Shared Sub WriteClearChangeLogEntry(ByVal SourceTypeName As String, ByVal TruncateDate As Date)
        ' Goes through the String/Date overload, which logs action ClearChangeLog against object
        ' id 0.
        ApplicationLog.WriteEntry(SourceTypeName, TruncateDate)
    End Sub

    Public Shared Sub WriteImportWizardLogEntry(ByVal ImportType As String)
        ' Forwards to the private String overload, which logs action ImportWizard against object
        ' id 0.
        ApplicationLog.WriteEntry(ImportType)
    End Sub

    Public Shared Sub WriteEntry(ByVal sourceId As Integer, ByVal sourceType As Type, ByVal sourceTypeDescription As String, ByVal action As Enumerations.ApplicationLogAction)

      Try

        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
          Using cmd = cm.Connection.CreateCommand

            'set the command
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "[admin].[addApplicationLogEntry]"

            'Add Parameters n VALUES 
            cmd.Parameters.AddWithValue("@ObjectId", sourceId)
            cmd.Parameters.AddWithValue("@ObjectType", sourceTypeDescription)
            cmd.Parameters.AddWithValue("@ObjectTypeFullName", sourceType.FullName)
            ' The action is stored by its numeric enum value.
            cmd.Parameters.AddWithValue("@ActionId", Convert.ToInt32(action))
            cmd.Parameters.AddWithValue("@ApplicationVersion", VersionDetails.ApplicationFileVersion)
            cmd.Parameters.AddWithValue("@UserName", Security.Principal.CurrentPrincipal().UserName)
            cmd.Parameters.AddWithValue("@MachineName", System.Environment.MachineName)
            cmd.Parameters.AddWithValue("@WindowsUser", String.Format("{0}\{1}", System.Environment.UserDomainName, System.Environment.UserName))
            cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

            cmd.ExecuteNonQuery()

          End Using
        End Using
      Catch ex As System.Exception
        ' A failed write is rethrown for every action except Delete; a Delete logging failure is
        ' swallowed, so a Delete caller never sees the exception.
        If action <> Enumerations.ApplicationLogAction.Delete Then
          Throw
        Else
          'do nothing
        End If
      End Try

    End Sub

    ''' <summary>
    ''' There is no single object here, so ObjectId is 0 and the full type name is empty;
    ''' TruncateDate is the only parameter this overload adds over the others.
    ''' </summary>
    Public Shared Sub WriteEntry(ByVal SourceTypeName As String, ByVal TruncateDate As Date)

      'set the command
      Dim params As New Dictionary(Of String, Object)
      params.Add("@ObjectId", 0)
      params.Add("@ObjectType", SourceTypeName)
      params.Add("@ObjectTypeFullName", String.Empty)
      params.Add("@TruncateDate", TruncateDate)
      params.Add("@ActionId", Enumerations.ApplicationLogAction.ClearChangeLog)
      params.Add("@ApplicationVersion", VersionDetails.ApplicationFileVersion)
      params.Add("@UserName", Security.Principal.CurrentPrincipal().UserName)
      params.Add("@MachineName", System.Environment.MachineName)
      params.Add("@WindowsUser", String.Format("{0}\{1}", System.Environment.UserDomainName, System.Environment.UserName))

      Calvefen.Vision.Platform.Core.Data.ScalarCommand.ExecuteNonQuery("[admin].[addApplicationLogEntry]", params, True)

    End Sub


    ''' <summary>
    ''' Same shape as the change-log clear overload without the date, with the import type stored as
    ''' the object type.
    ''' </summary>
    Private Shared Sub WriteEntry(ByVal ImportType As String)

        'set the command
        Dim params As New Dictionary(Of String, Object)
        params.Add("@ObjectId", 0)
        params.Add("@ObjectType", ImportType)
        params.Add("@ObjectTypeFullName", String.Empty)
        params.Add("@ActionId", Enumerations.ApplicationLogAction.ImportWizard)
        params.Add("@ApplicationVersion", VersionDetails.ApplicationFileVersion)
        params.Add("@UserName", Security.Principal.CurrentPrincipal().UserName)
        params.Add("@MachineName", System.Environment.MachineName)
        params.Add("@WindowsUser", String.Format("{0}\{1}", System.Environment.UserDomainName, System.Environment.UserName))

        Calvefen.Vision.Platform.Core.Data.ScalarCommand.ExecuteNonQuery("[admin].[addApplicationLogEntry]", params, True)

    End Sub

End Class

End Namespace
