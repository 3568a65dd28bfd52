' Loads a campaign as a read-only business object and exposes its related records. GetObject sends
' the Id through the data portal to DataPortal_Fetch, which reads one row from a stored procedure
' and fills the scalar properties. Related lists and histories (reminders, documents, histories,
' extended properties, change log) are not read during the fetch. Each is loaded on first access
' from the already-loaded Id and then kept for the object's lifetime. The small classes after
' Campaign bind generic bases to the campaign object type, log type or document store.
Imports System.Data
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Common.Enquiry.ChangeLogInfoList(Of Calvefen.Vision.Platform.ContactManagement.Enquiry.CampaignChangeLogInfoList)

Namespace ContactManagement.Enquiry
    ''' <summary>
    ''' Read-only campaign whose scalar values are set only inside DataPortal_Fetch; every other
    ''' property is filled lazily the first time it is read.
    ''' </summary>
    <Serializable()> _
    Public Class Campaign
        Inherits CalvefenReadOnlyBase(Of Campaign)
        Implements ICustomViewData

#Region "Data Declarations"

        ''' <summary>
        ''' Per-instance cache of custom view results keyed by view name. It is a plain field, not a
        ''' registered property, so FieldManager does not track it, and entries are never refreshed
        ''' or removed once added.
        ''' </summary>
        Private _customViewData As New Dictionary(Of String, DataSet)

#End Region

#Region " Class Property declarations "
        ''' <summary>
        ''' Overrides the base Id and is loaded from the CampaignId column; every lazy loader below
        ''' uses it as the lookup key.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.StartDate)

        Public ReadOnly Property StartDate() As Date?
            Get
                Return GetProperty(_StartDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.EndDate)

        Public ReadOnly Property EndDate() As Date?
            Get
                Return GetProperty(_EndDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds display text rather than a date: the creating user and the short date, joined by
        ''' DataPortal_Fetch.
        ''' </summary>
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedOn)

        Public ReadOnly Property CreatedOn() As String
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Built the same way as CreatedOn, from the last modifying user and date.
        ''' </summary>
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedOn)

        Public ReadOnly Property LastModifiedOn() As String
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        'Make sure that LoadProperty(of ... is used for any property set in the ReminderInfoList get Calculated property
        Private Shared ReadOnly _RemindersProperty As PropertyInfo(Of ReminderInfoList) = RegisterProperty(Of ReminderInfoList)(Function(c) c.Reminders)

        Public ReadOnly Property Reminders() As ReminderInfoList
            Get
                ' FieldExists is false only until the first load, so the reminder query runs once
                ' per instance; an empty list still counts as loaded and is not queried again.
                If FieldManager.FieldExists(_RemindersProperty) = False Then
                    LoadProperty(Of ReminderInfoList)(_RemindersProperty, Common.Enquiry.ReminderInfoList.GetList(Id, ReminderType.Campaign))
                End If
                Return GetProperty(_RemindersProperty)
            End Get
        End Property

        ''' <summary>
        ''' The document store is fetched with this campaign's Id and the type
        ''' Platform.ContactManagement.Campaign, not this Enquiry Campaign class.
        ''' </summary>
        Private Shared ReadOnly _DocumentStoreProperty As PropertyInfo(Of CampaignDocumentStoreInfoList) = RegisterProperty(Of CampaignDocumentStoreInfoList)(Function(c) c.DocumentStore)
        Public ReadOnly Property DocumentStore() As CampaignDocumentStoreInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentStoreProperty) Then
                    LoadProperty(Of CampaignDocumentStoreInfoList)(_DocumentStoreProperty, Platform.Common.Enquiry.DocumentStoreInfoList(Of CampaignDocumentStoreInfoList).GetList(Id, GetType(Platform.ContactManagement.Campaign)))
                End If
                Return GetProperty(_DocumentStoreProperty)
            End Get
        End Property

        Private Shared ReadOnly _CaseFileHistoryProperty As PropertyInfo(Of CampaignCaseFileHistory) = RegisterProperty(Of CampaignCaseFileHistory)(Function(c) c.CaseFileHistory)
        Public ReadOnly Property CaseFileHistory() As CampaignCaseFileHistory
            Get
                ' Same lazy pattern: the history object is fetched through the generic GetObject
                ' with this campaign's Id on first read, then reused.
                If Not FieldManager.FieldExists(_CaseFileHistoryProperty) Then
                    LoadProperty(Of CampaignCaseFileHistory)(_CaseFileHistoryProperty, CalvefenGeneralBusinessBase(Of CampaignCaseFileHistory).GetObject(Id))
                End If
                Return GetProperty(_CaseFileHistoryProperty)

            End Get
        End Property

        Private Shared ReadOnly _ActivityHistoryProperty As PropertyInfo(Of CampaignActivityHistory) = RegisterProperty(Of CampaignActivityHistory)(Function(c) c.ActivityHistory)
        Public ReadOnly Property ActivityHistory() As CampaignActivityHistory
            Get
                ' Loaded on first read using the Id; later reads return the same instance.
                If Not FieldManager.FieldExists(_ActivityHistoryProperty) Then
                    LoadProperty(Of CampaignActivityHistory)(_ActivityHistoryProperty, CalvefenGeneralBusinessBase(Of CampaignActivityHistory).GetObject(Id))
                End If
                Return GetProperty(_ActivityHistoryProperty)
            End Get
        End Property


        Private Shared ReadOnly _LeadHistoryProperty As PropertyInfo(Of LeadHistory) = RegisterProperty(Of LeadHistory)(Function(c) c.LeadHistory)
        Public ReadOnly Property LeadHistory() As LeadHistory
            Get
                ' Loaded on first read using the Id; later reads return the same instance.
                If Not FieldManager.FieldExists(_LeadHistoryProperty) Then
                    LoadProperty(Of LeadHistory)(_LeadHistoryProperty, CalvefenGeneralBusinessBase(Of LeadHistory).GetObject(Id))
                End If
                Return GetProperty(_LeadHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _OpportunityHistoryProperty As PropertyInfo(Of OpportunityHistory) = RegisterProperty(Of OpportunityHistory)(Function(c) c.OpportunityHistory)
        Public ReadOnly Property OpportunityHistory() As OpportunityHistory
            Get
                ' Loaded on first read using the Id; later reads return the same instance.
                If Not FieldManager.FieldExists(_OpportunityHistoryProperty) Then
                    LoadProperty(Of OpportunityHistory)(_OpportunityHistoryProperty, CalvefenGeneralBusinessBase(Of OpportunityHistory).GetObject(Id))
                End If
                Return GetProperty(_OpportunityHistoryProperty)
            End Get
        End Property


        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of CampaignExtendedPropertyInfoList) = RegisterProperty(Of CampaignExtendedPropertyInfoList)(Function(c) c.ExtendedProperties)
        Public ReadOnly Property ExtendedProperties() As CampaignExtendedPropertyInfoList
            Get
                ' Uses the Friend GetList overload below, which fetches by the Campaign type name
                ' and this Id.
                If Not FieldManager.FieldExists(_ExtendedPropertiesProperty) Then
                    LoadProperty(Of CampaignExtendedPropertyInfoList)(_ExtendedPropertiesProperty, CampaignExtendedPropertyInfoList.GetList(Id))
                End If
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property


        ''' <summary>
        ''' One field backs ClearChangeLogHistory, ChangeLog and ChangeLogHistory. Whichever of the
        ''' three is read first loads the list, and the other two reuse it. Each must repeat the
        ''' FieldExists check, because any of them may be the first read.
        ''' </summary>
        Private Shared ReadOnly _ChangeLogProperty As PropertyInfo(Of CampaignChangeLogInfoList) = RegisterProperty(Of CampaignChangeLogInfoList)(Function(c) c.ChangeLogHistory)
        Public ReadOnly Property ClearChangeLogHistory() As String
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(Of CampaignChangeLogInfoList)(_ChangeLogProperty, ChangeLogInfoList(Of CampaignChangeLogInfoList).GetList(Id))
                End If
                ' Returns the ClearChangeLogHistory string computed by the loaded change log list.
                Return GetProperty(_ChangeLogProperty).ClearChangeLogHistory

            End Get
        End Property
        Public ReadOnly Property ChangeLog() As String
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(Of CampaignChangeLogInfoList)(_ChangeLogProperty, ChangeLogInfoList(Of CampaignChangeLogInfoList).GetList(Id))
                End If
                ' Renders the shared change log list as text in ChangeLogOrder.Descending order.
                Return GetProperty(_ChangeLogProperty).GetLog(ChangeLogOrder.Descending)

            End Get
        End Property
        Public ReadOnly Property ChangeLogHistory() As CampaignChangeLogInfoList
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(Of CampaignChangeLogInfoList)(_ChangeLogProperty, ChangeLogInfoList(Of CampaignChangeLogInfoList).GetList(Id))
                End If
                Return GetProperty(_ChangeLogProperty)

            End Get
        End Property
#End Region

#Region " Business Methods "

#End Region

#Region " Shared Methods"

        ''' <summary>
        ''' A private constructor keeps callers from creating an empty campaign whose Id would stay
        ''' zero; instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
            ' nothing public
        End Sub

        Public Shared Function GetObject(ByVal Id As Integer) As Campaign
            ' The Id is wrapped in SingleCriteria so the data portal routes the call to the
            ' matching DataPortal_Fetch overload below.
            Return DataPortal.Fetch(Of Campaign)(New SingleCriteria(Of Campaign, Integer)(Id))
        End Function

#End Region

#Region " Child Data Portal Methods"

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Runs the fetch for GetObject. Only scalar values are loaded here; collections and
        ''' histories wait for their own property getters.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Campaign, Integer))
            Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command As SqlCommand = connection.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[crm].[getCampaign]"
                    command.Parameters.AddWithValue("@CampaignId", criteria.Value)
                    ' Wraps the raw reader in ExtendedSafeDataReader, whose typed getters read
                    ' columns by name, including the nullable date getter used for StartDate and
                    ' EndDate.
                    Using reader = New ExtendedSafeDataReader(command.ExecuteReader)
                        ' An Id with no matching row raises DoesNotExistException, which reaches
                        ' the GetObject caller through the data portal. Only the first row is
                        ' read; any further rows are ignored.
                        If reader.Read = False Then
                            Throw New DoesNotExistException(GetType(Campaign))
                        End If
                        ' LoadProperty is used because these properties have no setters and are
                        ' read-only to callers.
                        LoadProperty(_IdProperty, reader.GetInteger("CampaignId"))
                        LoadProperty(_CodeProperty, reader.GetString("Code"))
                        LoadProperty(_DescriptionProperty, reader.GetString("Description"))
                        ' GetNullableDateTime keeps a missing start or end date as Nothing instead
                        ' of a default date.
                        LoadProperty(_StartDateProperty, reader.GetNullableDateTime("StartDate"))
                        LoadProperty(_EndDateProperty, reader.GetNullableDateTime("EndDate"))
                        LoadProperty(_ActiveProperty, reader.GetBoolean("IsActive"))
                        ' Stored as formatted text. For example, CreatedBy "Admin" gives "Admin -
                        ' " followed by the creation date in the current culture's short date
                        ' pattern.
                        LoadProperty(_CreatedOnProperty, String.Format("{0} - {1:d}", reader.GetString("CreatedBy"), reader.GetDateTime("CreatedOn")))
                        LoadProperty(_LastModifiedOnProperty, String.Format("{0} - {1:d}", reader.GetString("LastModifiedBy"), reader.GetDateTime("LastModifiedOn")))
                        LoadProperty(_NotesProperty, reader.GetString("Notes"))
                    End Using
                End Using
            End Using
        End Sub

#End Region

#Region " ICustomViewData "

        ''' <summary>
        ''' The first call for a given info.Name runs CustomView.GetCustomViewData with this
        ''' campaign's Id and stores the DataSet. Later calls with the same name return that stored
        ''' DataSet without querying again, even if the underlying data has changed.
        ''' </summary>
        Public Function GetCustomViewData(info As Platform.Admin.ExternalDataViewerInfo) As DataSet Implements ICustomViewData.GetCustomViewData
            If _customViewData.ContainsKey(info.Name) = False Then
                _customViewData.Add(info.Name, Platform.Enquiry.CustomView.GetCustomViewData(info, Id))
            End If
            Return _customViewData.Item(info.Name)
        End Function
#End Region


    End Class

    ''' <summary>
    ''' Supplies only the object type, so the shared case file history base loads case files for
    ''' campaigns.
    ''' </summary>
    <Serializable()> _
    Public Class CampaignCaseFileHistory
        Inherits CaseFileHistory(Of CampaignCaseFileHistory)

        Public Overrides ReadOnly Property ObjectType() As ObjectType
            Get
                Return ObjectType.Campaign
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Supplies only the object type, so the shared activity history base loads activities for
    ''' campaigns.
    ''' </summary>
    <Serializable()> _
    Public Class CampaignActivityHistory
        Inherits ActivityHistory(Of CampaignActivityHistory)

        Public Overrides ReadOnly Property ObjectType() As ObjectType
            Get
                Return ObjectType.Campaign
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Binds the generic extended property list to the Campaign type name, which serves as the key
    ''' for its property definitions and values.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CampaignExtendedPropertyInfoList
        Inherits ExtendedPropertyInfoList(Of CampaignExtendedPropertyInfoList)

        Public Overloads Shared Function Exists() As Boolean
            ' Checks whether extended properties are defined for the Campaign type name.
            Return Exists(GetType(Campaign).Name)
        End Function

        Friend Overloads Shared Function GetList(ByVal ObjectId As Integer) As CampaignExtendedPropertyInfoList
            ' Root fetch for one campaign's extended property values, keyed by type name and
            ' object Id. Campaign.ExtendedProperties calls it.
            Return DataPortal.Fetch(Of CampaignExtendedPropertyInfoList)(New ExtendedPropertyInfoCriteria(GetType(Campaign).Name, ObjectId))
        End Function

        Friend Overloads Shared Function GetList(ByVal propertyInfo As List(Of ExtendedPropertyInfo), ByVal edr As ExtendedSafeDataReader) As CampaignExtendedPropertyInfoList
            ' Child fetch that builds the list from supplied property definitions and an already
            ' open reader, so the list is filled without a separate root fetch.
            Return DataPortal.FetchChild(Of CampaignExtendedPropertyInfoList)(propertyInfo, edr)
        End Function

    End Class

    ''' <summary>
    ''' Ties the generic change log list to ChangeLogTypes.Campaign; the shared base uses LogType
    ''' for campaign change log entries.
    ''' </summary>
    <Serializable()> _
    Public Class CampaignChangeLogInfoList
        Inherits ChangeLogInfoList(Of CampaignChangeLogInfoList)

        Protected Overrides ReadOnly Property LogType() As ChangeLogTypes
            Get
                Return ChangeLogTypes.Campaign
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Empty subclass that serves as the closed generic type for the campaign document store list
    ''' returned by Campaign.DocumentStore.
    ''' </summary>
    <Serializable()> _
    Public Class CampaignDocumentStoreInfoList
        Inherits DocumentStoreInfoList(Of CampaignDocumentStoreInfoList)

    End Class


End Namespace
