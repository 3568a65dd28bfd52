Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Security
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data.SqlClient

Namespace ContactManagement.Transaction

    ''' <summary>
    ''' This class defines a collection of CaseFileInfo
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public Class MyCaseFileInfoList
        Inherits CalvefenReadOnlyListBase(Of MyCaseFileInfoList, CaseFileInfo)
        Implements IExtendedPropertyInfoList

#Region " Business Methods "

        ''' <summary>
        ''' Holds the Custom Extended properites for the case file
        ''' </summary>
        ''' 
        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _ExtendedProperties
            End Get
        End Property

        Private _ExtendedProperties As ICustomFields

        Private _CacheProperties As CacheRepository

        ''' <summary>
        ''' Holds the cache  properites for the Case file object. 
        ''' Cache key should maintain single object behaviour
        ''' The key could be related to what user wishes
        ''' </summary>
        ''' 
        Friend Overrides ReadOnly Property CacheProperities As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

        ''' <summary>
        ''' This function defines which object need to be removed from cache only instead of removing all from cache. 
        ''' <remarks>This is being done with intend to prevent blinking of items when cache removal and refreshment happens at same time</remarks>
        ''' </summary>
        ''' 
        Protected Overrides Function ItemsRemovedFromCache(LastRetrievedOn As DateTime) As List(Of Integer)

            Dim lst As New List(Of Integer)()

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getCaseFileIdsRemovedFromCache]"
                    cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut

                    cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", LastRetrievedOn)

                    ' The current Ids go as one comma-separated string, for example "3,7,12". An
                    ' empty list sends an empty string.
                    cmd.Parameters.AddTableParameter("@CaseFileIds", Me.ToList().Select(Function(obj) obj.Id.ToString()).ToDelimeterSeparatedString(","))

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            lst.Add(edr.GetInteger("CaseFileId"))
                        End While
                    End Using
                End Using
            End Using

            Return lst

        End Function

#End Region

#Region " Constructors "

        Private Sub New()
            ' The cache is keyed by "CaseFile" with no extra key value, so one cached list stands
            ' for this object.
            _CacheProperties = New CacheRepository("CaseFile", Nothing)
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' A fetch without criteria passes a null date, which means a full load.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of MyCaseFileInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        ''' <summary>
        ''' Retrieves all CaseFileInfo objects from repository.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of MyCaseFileInfoList, Nullable(Of DateTime)))

            ' The list is opened for Add during the load and set read-only again at the end.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getCaseFileInfo]"
                    cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut
                    cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                    cmd.Parameters.AddWithValue("@IsUserlist", True)

                    ' The date is only sent for an incremental load. With no date the parameter is
                    ' omitted rather than sent as null.
                    If criteria.Value.HasValue Then cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' The first result set defines the custom field layout. It must be read
                        ' before any case row, since each CaseFileInfo fetches its custom fields
                        ' from the reader; NextResult then moves to the case rows.
                        CustomFields(Of CaseFileInfo).InitFields(GetType(CaseFile).Name, edr)

                        _ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of CaseFileInfo))()
                        edr.NextResult()

                        ' Each row becomes one CaseFileInfo. The reader is advanced only here.
                        While edr.Read
                            Dim obj = CaseFileInfo.GetObject(edr)
                            Me.Add(obj)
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
