' Loads a read-only list of service request history rows for one object and date range through the
' CSLA data portal. GetList wraps its arguments in an immutable ViewCriteria and asks the data
' portal to fetch. DataPortal_Fetch runs [sv].[getServiceRequestHistory] with those four values
' and adds one ServiceRequestInfo per returned row. The list is unlocked, and its change events
' silenced, only while rows are added.
Imports Csla
Imports System.Data.SqlClient
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service.Enquiry
    <Serializable()>
    Public NotInheritable Class ServiceRequestInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceRequestInfoList, ServiceRequestInfo)

#Region "   Constructors    "
        ''' <summary>
        ''' Private, so instances come only through the data portal via GetList.
        ''' </summary>
        Private Sub New()

            ' prevent direct creation
        End Sub
#End Region

#Region "   Authorization Rules "

#End Region

#Region "   Object Authorization Rules  "

#End Region

#Region " Shared Factory Methods "

        ''' <summary>
        ''' Returns a <see cref="ServiceRequestInfoList"/> holding the <see cref="ServiceRequestInfo"/> objects that match the search criteria.
        ''' </summary>
        ''' <returns>A collection of <see cref="ServiceRequestInfo"/> objects.</returns>
        ''' <exception cref="DataPortalException">Thrown if an error occurs during the data access operation.</exception>
        Friend Shared Function GetList(ObjectId As Integer, ObjectTypeId As Enumerations.ObjectType, StartDate As DateTime, EndDate As DateTime) As ServiceRequestInfoList
            ' The data portal routes this call to the DataPortal_Fetch overload that takes a
            ' ViewCriteria.
            Return DataPortal.Fetch(Of ServiceRequestInfoList)(New ViewCriteria(ObjectId, ObjectTypeId, StartDate, EndDate))
        End Function

#End Region

#Region " Overrides "

        ''' <summary>
        ''' IsReadOnly has to be lifted before Add can work on a read-only list, and change events
        ''' are off so the load raises none per row. Both settings are restored after the Using
        ''' blocks close. An empty result gives an empty list.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As ViewCriteria)
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Cmd = cm.Connection.CreateCommand
                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.CommandText = "[sv].[getServiceRequestHistory]"
                    Cmd.Parameters.AddWithValue("@ObjectId", criteria.ObjectId)
                    Cmd.Parameters.AddWithValue("@ObjectTypeId", criteria.ObjectTypeId)
                    Cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    Cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Rows are added in the order the reader returns them.
                    Using sdr As New ExtendedSafeDataReader(Cmd.ExecuteReader)
                        While sdr.Read
                            Me.Add(ServiceRequestInfo.GetObject(sdr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

#Region " Criteria "

        ''' <summary>
        ''' Carries the four fetch arguments. Its type is what selects the matching DataPortal_Fetch
        ''' overload.
        ''' </summary>
        <Serializable()>
        Public NotInheritable Class ViewCriteria
            Inherits CriteriaBase

            Public ReadOnly Property ObjectId As Integer
            Public ReadOnly Property ObjectTypeId As Enumerations.ObjectType
            Public ReadOnly Property StartDate As DateTime
            Public ReadOnly Property EndDate As DateTime

            ''' <summary>
            ''' Assigns the backing fields of the read-only auto-properties, which can only be set
            ''' here.
            ''' </summary>
            Public Sub New(ObjectId As Integer, ObjectTypeId As Enumerations.ObjectType, StartDate As DateTime, EndDate As DateTime)
                Me._ObjectId = ObjectId
                Me._ObjectTypeId = ObjectTypeId
                Me._StartDate = StartDate
                Me._EndDate = EndDate
            End Sub

        End Class

#End Region

    End Class
End Namespace
