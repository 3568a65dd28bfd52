' Loads a read-only list of open service requests from a stored procedure, optionally limited to
' those changed since a last retrieval date. The parameterless fetch forwards to the criteria
' overload with an empty date, so both paths share one loading routine. The reader's first result
' set sets up the custom field definitions and, when access is allowed, the extended properties.
' The second result set holds the request rows. The list is unlocked and change notifications are
' switched off while rows are added, then both are restored.
Imports Csla
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Service.Enquiry

Namespace Service

    <Serializable()>
    Public NotInheritable Class OpenServiceRequestInfoList
        Inherits CalvefenReadOnlyListBase(Of OpenServiceRequestInfoList, ServiceRequestInfo)
        Implements IExtendedPropertyInfoList

#Region " Properties "

        ''' <summary>
        ''' Stays Nothing when the extended property access check fails during fetch.
        ''' </summary>
        Private _ExtendedProperties As ICustomFields
        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _ExtendedProperties
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Prevents client code from creating a new instance - use factory methods instead.
        ''' </summary>
        Private Sub New()
            ' prevents client code from creating a new instance - use factory methods instead.
        End Sub

#End Region

#Region " Factory Methods "

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch()
            ' Passing Nothing leaves criteria.Value without a value, so @LastRetrievalDate is
            ' never added and every open request is returned.
            DataPortal_Fetch(New SingleCriteria(Of OpenServiceRequestInfoList, Date?)(Nothing))
        End Sub


        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of OpenServiceRequestInfoList, Date?))

            ' Add fails on a locked read-only list, and pausing notifications stops bound controls
            ' from getting one event per row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using mgr = ConnectionManager.GetCompanyManager( _
                    ConnectionManager.ConnectionType.Platform)
                Using cmd = mgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceRequestInfo]"
                    cmd.Parameters.AddWithValue("@OnlyOpenServiceRequests", True)

                    If criteria.Value.HasValue Then
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' Init custom fields before loading
                        CustomFields(Of ServiceRequestInfo).InitFields(GetType(ServiceRequest).Name, dr)

                        ' When this check fails, the custom field setup above still runs, but
                        ' ExtendedProperties stays Nothing.
                        If ServiceRequestExtendedPropertyInfoList.CanAccess Then
                            _ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of ServiceRequestInfo))()
                        End If

                        ' The first result set is only used for field setup, so the rows come from
                        ' the next result set.
                        dr.NextResult()

                        Do While dr.Read()
                            Me.Add(ServiceRequestInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
