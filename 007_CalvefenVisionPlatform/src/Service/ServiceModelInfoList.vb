' Loads the service model summaries through the [sv].[getServiceModelInfo] procedure, optionally
' limited by a last retrieval date. The reader's first result set initialises the shared custom
' field setup for ServiceModelInfo and, with access, the list-level ExtendedProperties. The second
' result set holds one row per model, and each row is turned into a ServiceModelInfo. The list
' also supplies the base class with a CacheRepository named ServiceModel.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common.Common
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security


Namespace Service

    ''' <summary>
    ''' Service Model InfoList
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelInfoList, ServiceModelInfo)
        Implements IExtendedPropertyInfoList
#Region " Business Methods "

        Private _ExtendedProperties As ICustomFields
        Private _CacheProperties As New CacheRepository("ServiceModel", Nothing)

        ''' <summary>
        ''' Get Extended Attributes
        ''' </summary>
        Public ReadOnly Property ExtendedProperties() As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _ExtendedProperties
            End Get
        End Property

        Friend Overrides ReadOnly Property CacheProperities() As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property


#End Region
#Region " Factory Methods "

        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            ' The parameterless fetch passes a null date, so no @LastRetrievalDate parameter is
            ' added at all.
            DataPortal_Fetch(New SingleCriteria(Of ServiceModelInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceModelInfoList, Date?))

            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceModelInfo]"
                    ' Uses the longer shared timeout rather than the command's default.
                    cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut

                    If criteria.Value.HasValue Then
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' Must run before NextResult, because it takes the first result set;
                        ' ServiceModelInfo rows are read only from the second set.
                        CustomFields(Of ServiceModelInfo).InitFields(GetType(Calvefen.Vision.Platform.Service.ServiceModel).Name, dr)

                        If CalvefenReadOnlyListBase(Of Enquiry.ModelExtendedPropertyInfoList, ExtendedPropertyInfo).CanAccess Then
                            _ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of ServiceModelInfo))()
                        End If

                        ' Moves to the model rows; an empty second set gives an empty list.
                        dr.NextResult()
                        While dr.Read
                            Me.Add(ServiceModelInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Relocks the list and turns notifications back on after all rows are added, matching
            ' the unlock at the top of the fetch.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub
#End Region

    End Class

End Namespace
