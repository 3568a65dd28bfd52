' Fetches the current user's open case files into a read-only list of CaseFileInfo rows, together
' with the custom field definitions for case files. The [crm].[getCaseFileInfo] stored procedure
' returns two result sets. The first describes the custom fields and feeds ExtendedProperties, and
' the second holds the case file rows. A null date fetches without a last retrieval date.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace ContactManagement.Transaction

    <Serializable()>
    Public Class OpenCaseFileInfoList
        Inherits CalvefenReadOnlyListBase(Of OpenCaseFileInfoList, CaseFileInfo)
        Implements IExtendedPropertyInfoList

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Nothing until a fetch has run; DataPortal_Fetch assigns it from the first result set.
        ''' </summary>
        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties


#End Region

#Region " Factory Methods & Constructor "

        Private Sub New()
            ' prevent direct creation
        End Sub

        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of OpenCaseFileInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of OpenCaseFileInfoList, Date?))

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getCaseFileInfo]"
                    ' Uses the platform's extended timeout rather than the default one.
                    cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut
                    cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                    cmd.Parameters.AddWithValue("@IsUserlist", False)
                    ' @LastRetrievalDate is sent only when a date was supplied.
                    If (criteria.Value.HasValue()) Then
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If
                    Using sdr = New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' Order matters here: the field definitions are read from the first result
                        ' set under the name "CaseFile" before the child CustomFields object is
                        ' fetched. NextResult must come next, so that the loop reads case file
                        ' rows rather than field rows.
                        Call CustomFields(Of CaseFileInfo).InitFields(GetType(CaseFile).Name, sdr)

                        Me._ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of CaseFileInfo))()

                        sdr.NextResult()

                        Do While sdr.Read()
                            Me.Add(CaseFileInfo.GetObject(sdr))
                        Loop
                    End Using
                End Using
            End Using

            ' Relocks the list and restores change events only after both result sets have been
            ' consumed.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
