' Loads a read-only list of service items from a stored procedure that returns two result sets:
' custom field definitions first, then the item rows. The parameterless fetch hands an empty date
' to the date-based fetch, so both share one loading routine. The reader must move past the field
' definitions before rows become ServiceItemInfo children. The list is unlocked, with its change
' events muted, only while it loads.
Imports Csla
Imports Csla.Security
Imports Csla.Data
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.CoreExtensions
Imports Calvefen.Vision.Platform.Service.Enquiry

Namespace Service

    <Serializable()> _
    Public NotInheritable Class ServiceItemInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceItemInfoList, ServiceItemInfo)
        Implements IExtendedPropertyInfoList
#Region "Properties"

        Private _ExtendedProperties As ICustomFields
        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _ExtendedProperties
            End Get
        End Property

        Friend Overrides ReadOnly Property CacheProperities As Core.Cache.CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

        ''' <summary>
        ''' Created once per list instance; the repository is named ServiceItem, carries five
        ''' related names and is returned through CacheProperities.
        ''' </summary>
        Private _CacheProperties As New Core.Cache.CacheRepository("ServiceItem", New List(Of String) From {"ServiceGroup", "Customer", "FixedAsset", "Product", "ServiceModel"})
#End Region

#Region "Factory Methods"

        Private Sub New()
        End Sub

#End Region

#Region "Data Access"

        Private Overloads Sub DataPortal_Fetch()
            ' A Nothing date makes the overload below skip the @LastRetrievalDate parameter.
            DataPortal_Fetch(New SingleCriteria(Of ServiceItemInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of ServiceItemInfoList, Date?))

            Me.IsReadOnly = False
            ' Muting events keeps each Add in the loop from raising its own ListChanged
            ' notification; both flags are restored after the reader and connection close.
            Me.RaiseListChangedEvents = False

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    ' Setup command
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceItemInfo]"

                    cmd.CommandTimeout = Core.Data.Database.DefaultExtendedCommandTimeOut

                    ' With no date the parameter is left out entirely rather than sent as DBNull.
                    If criteria.Value IsNot Nothing Then
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' Consumes the first result set as the field definitions for ServiceItem;
                        ' it has to run before NextResult, which moves past that set.
                        CustomFields(Of ServiceItemInfo).InitFields(GetType(ServiceItem).Name, edr)

                        ' Fetch the extended prop list from the db
                        If CalvefenReadOnlyListBase(Of ExtendedPropertyInfoList, ExtendedPropertyInfo).CanAccess() Then
                            ' Filled only when the access check passes, so ExtendedProperties
                            ' stays Nothing for callers without access.
                            _ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of ServiceItemInfo))()
                        End If

                        ' The second result set holds the item rows read below.
                        edr.NextResult()

                        While edr.Read
                            Me.Add(ServiceItemInfo.GetObject(edr))
                        End While

                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
