' Loads service action template summaries from the platform database into a read-only list of
' ServiceActionTemplateInfo, one item per row returned by the stored procedure. The parameterless
' fetch hands a null date to the criteria overload, so the procedure runs without the date
' parameter. Each row is wrapped through ServiceActionTemplateInfo.GetObject.
Option Strict On
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

    <Serializable()> _
    Public NotInheritable Class ServiceActionTemplateInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceActionTemplateInfoList, ServiceActionTemplateInfo)

#Region " Constructor "

        Private Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Populates list with all templates
        ''' </summary>
        ''' <remarks>Used by XML-Data Extracter</remarks>
        Private Overloads Sub DataPortal_Fetch()

            DataPortal_Fetch(New SingleCriteria(Of ServiceActionTemplateInfoList, Date?)(Nothing))

        End Sub

        ''' <summary>
        ''' Populates list with ServiceActionTemplateInfo objects
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceActionTemplateInfoList, Date?))

            ' Add needs IsReadOnly to be False. With events muted, bound consumers get no notice
            ' for each row during the load.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cn = ConnectionManager.GetCompanyManager( _
                                                    ConnectionManager.ConnectionType.Platform)

                Using cmd = cn.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceActionTemplateInfo]"

                    ' A null date adds no parameter at all rather than passing a DBNull value, so
                    ' the procedure falls back to its own default.
                    If criteria.Value.HasValue Then cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While edr.Read

                            Me.Add(ServiceActionTemplateInfo.GetObject(edr))

                        End While

                    End Using

                End Using

            End Using

            ' Runs only after the reader, command and connection are disposed, and locks the list
            ' against further edits.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
