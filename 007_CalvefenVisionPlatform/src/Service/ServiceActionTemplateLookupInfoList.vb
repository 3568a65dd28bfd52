' Builds the lookup list of service action templates. It runs the same stored procedure as
' ServiceActionTemplateInfoList but wraps each row as a ServiceActionTemplateLookupInfo. The
' parameterless fetch passes a null date, so no @LastRetrievalDate parameter is sent. A supplied
' date is forwarded unchanged. The list can be written only during the load and is read-only
' afterwards.
Option Strict On
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

    <Serializable()> _
    Public NotInheritable Class ServiceActionTemplateLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceActionTemplateLookupInfoList, ServiceActionTemplateLookupInfo)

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

            DataPortal_Fetch(New SingleCriteria(Of ServiceActionTemplateLookupInfoList, Date?)(Nothing))

        End Sub

        ''' <summary>
        ''' Populates list with ServiceActionTemplateLookupInfo objects
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceActionTemplateLookupInfoList, Date?))

            ' Add needs the list to be writable, and muting events stops bound lookups from
            ' refreshing once per row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cn = ConnectionManager.GetCompanyManager( _
                                                    ConnectionManager.ConnectionType.Platform)

                Using cmd = cn.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceActionTemplateInfo]"

                    ' The parameter exists only when a date is given; a null date leaves it out
                    ' entirely.
                    If criteria.Value.HasValue Then cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While edr.Read

                            Me.Add(ServiceActionTemplateLookupInfo.GetObject(edr))

                        End While

                    End Using

                End Using

            End Using

            ' Locks the list and turns notifications back on only after the reader and connection
            ' are disposed.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
