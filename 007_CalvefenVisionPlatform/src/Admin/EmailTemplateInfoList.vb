' Loads every row of the admin e-mail template table into a read-only list of EmailTemplateInfo
' items. A fetch with no criteria forwards to the date-criteria overload with a null date. That
' overload opens a platform connection, runs the query and turns each reader row into an item
' through EmailTemplateInfo.GetObject.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports System.Data.SqlClient

Namespace Admin
<Serializable()> Public NotInheritable Class EmailTemplateInfoList
    Inherits CalvefenReadOnlyListBase(Of EmailTemplateInfoList, EmailTemplateInfo)

#Region " Business Methods & Shared Methods "

#End Region

#Region " Exists "

#End Region

#Region " Criteria "

#End Region

#Region " Constructors "

    Private Sub New()
    End Sub

#End Region

#Region " Factory Methods "

#End Region

#Region " Data Access "

    Private Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of EmailTemplateInfoList, DateTime?)(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of EmailTemplateInfoList, DateTime?))
        ' The list is read-only, so it is opened for Add during the load and closed again at the
        ' end. List-changed events are muted meanwhile so bound controls do not react to each
        ' added item.
        IsReadOnly = False
        RaiseListChangedEvents = False
        Dim template As New List(Of ExtendedPropertyInfo)
        Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0}", "[admin].[EmailTemplate]")
                cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut
                If criteria.Value.HasValue Then
                End If

                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read()
                        Add(EmailTemplateInfo.GetObject(edr))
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
