' Builds read-only lists of saved export templates. GetList returns the placeholder entry followed
' by the templates for one export class, sorted by description. Each row becomes an
' ExportWizardTemplateInfo through its reader-based factory. The parameterless fetch reads every
' template in table order, with no placeholder and no filter.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data

Namespace Export
<Serializable()> _
Public Class ExportWizardTemplateInfoList : Inherits CalvefenReadOnlyListBase(Of ExportWizardTemplateInfoList, ExportWizardTemplateInfo)

#Region " Factory Methods "
    Private Sub New()
        ' require use of factory methods
    End Sub

    Public Shared Function GetList(ExportClass As String) As ExportWizardTemplateInfoList
        ' The ExportClass value must match the export type's full name that ExportWizardTemplate
        ' stored on creation; anything else returns only the placeholder.
        Return DataPortal.Fetch(Of ExportWizardTemplateInfoList)(New SingleCriteria(Of ExportWizardTemplateInfoList, String)(ExportClass))
    End Function

#End Region

#Region "Data Access"
    Private Overloads Sub DataPortal_Fetch()
        ' The list is opened for Add and change notifications are muted while loading, then both
        ' are restored at the end. An exception while reading skips the restore, leaving the list
        ' writable with notifications off.
        MyBase.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = _
                    String.Format( _
                                  "SELECT {0}, {1} FROM {2}", _
                                  "ExportTemplateId", _
                                  "Description", _
                                  "[cm].[ExportTemplate]" _
                                 )

                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(ExportWizardTemplateInfo.GetObject(edr))
                    End While
                End Using
            End Using
        End Using

        MyBase.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ExportWizardTemplateInfoList, String))
        MyBase.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        ' The placeholder goes in before the query, so it is always first and is present even when
        ' no template matches.
        Me.Add(ExportWizardTemplateInfo.GetObject)

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT {0}, {1} " & vbCrLf &
                                                "                                FROM {2} " & vbCrLf &
                                                "                               WHERE {3} = @ExportClass" & vbCrLf &
                                                "                               ORDER BY {4}", _
                                                "ExportTemplateId", _
                                                "Description", _
                                                "[cm].[ExportTemplate]", _
                                                "ExportClass", _
                                                "Description")
                cmd.Parameters.AddWithValue("@ExportClass", criteria.Value)

                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(ExportWizardTemplateInfo.GetObject(edr))
                    End While
                End Using
            End Using
        End Using

        MyBase.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class
End Namespace
