' Loads lead summaries for read-only display. Each list fetch runs [crm].[getLeadInfo] once. The
' first result set feeds the custom field definitions and the list-level extended properties. The
' reader then moves to the next result set, and each row becomes a LeadInfo through
' DataPortal.FetchChild and Child_Fetch, which also fetch that lead's own custom field values from
' the same reader. MyLeadInfoList runs the procedure for the signed-in user and can report which
' cached leads the database marks as removed, while OpenLeadInfoList runs it with a user id of 0;
' both unlock the list only while rows are added.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Cache

Namespace ContactManagement

    ''' <summary>
    ''' Snapshot of one lead row: every value is set once in Child_Fetch and is only read afterwards
    ''' through the properties below.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class LeadInfo
        Inherits CalvefenReadOnlyBase(Of LeadInfo)
        Implements IExtendedPropertyInfoList

        ''' <summary>
        ''' Holds the SaleId column, not a column named Id; the same value keys this lead's custom
        ''' field values and is what MyLeadInfoList sends when checking the cache.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property CreatedOn As DateTime
            Get
                Return _CreatedOn
            End Get
        End Property

        Public ReadOnly Property Probability As Decimal
            Get
                Return _Probability
            End Get
        End Property

        Public ReadOnly Property ForeignEstimatedValue As Decimal
            Get
                Return _ForeignEstimatedValue
            End Get
        End Property

        ''' <summary>
        ''' This and each lookup property after it hold one display string built from a code column
        ''' and a description or name column, not the two separate values.
        ''' </summary>
        Public ReadOnly Property Campaign As String
            Get
                Return _Campaign
            End Get
        End Property

        Public ReadOnly Property LeadStage As String
            Get
                Return _LeadStage
            End Get
        End Property

        Public ReadOnly Property OpportunityStage As String
            Get
                Return _OpportunityStage
            End Get
        End Property

        Public ReadOnly Property SalesSource As String
            Get
                Return _SalesSource
            End Get
        End Property

        Public ReadOnly Property SalesProcess As String
            Get
                Return _SalesProcess
            End Get
        End Property

        Public ReadOnly Property SalesCategory As String
            Get
                Return _SalesCategory
            End Get
        End Property

        Public ReadOnly Property Customer As String
            Get
                Return _Customer
            End Get
        End Property

        Public ReadOnly Property Currency As String
            Get
                Return _Currency
            End Get
        End Property

        Public ReadOnly Property SalesRepresentative As String
            Get
                Return _SalesRepresentative
            End Get
        End Property

        Public ReadOnly Property Industry As String
            Get
                Return _Industry
            End Get
        End Property

        Public ReadOnly Property Territory As String
            Get
                Return _Territory
            End Get
        End Property

        ''' <summary>
        ''' Per-lead custom field values, fetched from the same reader row as the other fields once
        ''' the Id is known.
        ''' </summary>
        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _ExtendedProperties
            End Get
        End Property

#Region "fields"

        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _Name As String
        Private _CreatedOn As DateTime
        Private _Probability As Decimal
        Private _ForeignEstimatedValue As Decimal
        Private _Campaign As String
        Private _LeadStage As String
        Private _OpportunityStage As String
        Private _SalesSource As String
        Private _SalesProcess As String
        Private _SalesCategory As String
        Private _Customer As String
        Private _Currency As String
        Private _SalesRepresentative As String
        Private _Industry As String
        Private _Territory As String

        Private _ExtendedProperties As ICustomFields

#End Region

        Private Sub New()
            ' Simple initializer
        End Sub

        ''' <summary>
        ''' Expects the reader to be positioned on a lead row already, because the list's loop calls
        ''' Read; FetchChild creates the instance through the private constructor and hands the
        ''' reader to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As LeadInfo

            Return DataPortal.FetchChild(Of LeadInfo)(dr)

        End Function

        ''' <summary>
        ''' Maps the current row of the getLeadInfo lead result set by column name, so the column
        ''' order returned by the procedure does not matter here.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            _Id = edr.GetInteger("SaleId")
            _Code = edr.GetString("Code")
            _Description = edr.GetString("Description")
            _Name = edr.GetString("Name")
            _CreatedOn = edr.GetDateTime("CreatedOn")
            _Probability = edr.GetDecimal("LeadProbability")
            _ForeignEstimatedValue = edr.GetDecimal("ForeignEstimatedValue")
            ' Every code and description pair goes through the same formatter, so all ten lookup
            ' values share one display form; Customer and SalesRepresentative pair the code with a
            ' Name column instead of a Description column.
            _Campaign = CommonCommands.FormatCodeAndDescription(edr.GetString("CampaignCode"), edr.GetString("CampaignDescription"))
            _LeadStage = CommonCommands.FormatCodeAndDescription(edr.GetString("LeadStageCode"), edr.GetString("LeadStageDescription"))
            _OpportunityStage = CommonCommands.FormatCodeAndDescription(edr.GetString("OpportunityStageCode"), edr.GetString("OpportunityStageDescription"))
            _SalesSource = CommonCommands.FormatCodeAndDescription(edr.GetString("SalesSourceCode"), edr.GetString("SalesSourceDescription"))
            _SalesProcess = CommonCommands.FormatCodeAndDescription(edr.GetString("SalesProcessCode"), edr.GetString("SalesProcessDescription"))
            _SalesCategory = CommonCommands.FormatCodeAndDescription(edr.GetString("SalesCategoryCode"), edr.GetString("SalesCategoryDescription"))
            _Customer = CommonCommands.FormatCodeAndDescription(edr.GetString("CustomerCode"), edr.GetString("CustomerName"))
            _Currency = CommonCommands.FormatCodeAndDescription(edr.GetString("CurrencyCode"), edr.GetString("CurrencyDescription"))
            _SalesRepresentative = CommonCommands.FormatCodeAndDescription(edr.GetString("SalesRepresentativeCode"), edr.GetString("SalesRepresentativeName"))
            _Industry = CommonCommands.FormatCodeAndDescription(edr.GetString("IndustryCode"), edr.GetString("IndustryDescription"))
            _Territory = CommonCommands.FormatCodeAndDescription(edr.GetString("TerritoryCode"), edr.GetString("TerritoryDescription"))
            ' Must stay after the _Id assignment, because the custom field values are fetched for
            ' this lead's Id from the current reader row.
            _ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of LeadInfo))(_Id, edr)
        End Sub

    End Class

    ''' <summary>
    ''' Lead list for the signed-in user that also works with the platform cache: the base class
    ''' gets a cache repository through CacheProperities and can ask which cached Ids the database
    ''' reports as removed.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class MyLeadInfoList
        Inherits CalvefenReadOnlyListBase(Of MyLeadInfoList, LeadInfo)
        Implements IExtendedPropertyInfoList

        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _ExtendedProperties
            End Get
        End Property

        ''' <summary>
        ''' Gives the base class this list's cache repository, which each instance creates once
        ''' under the name Sale.
        ''' </summary>
        Friend Overrides ReadOnly Property CacheProperities() As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

#Region "fields"

        Private _ExtendedProperties As ICustomFields
        ''' <summary>
        ''' Created with the list and never replaced, so every call to CacheProperities returns the
        ''' same repository.
        ''' </summary>
        Private _CacheProperties As New CacheRepository("Sale", Nothing)

#End Region

        ''' <summary>
        ''' Initializes a new instance of the <see cref="MyLeadInfoList"/> class.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            ' Simple initializer
        End Sub

        ''' <summary>
        ''' Given the time of the last retrieval, returns the SaleId values that
        ''' [crm].[getLeadIdsRemovedFromCache] reports for the current user and the Ids this list
        ''' currently holds.
        ''' </summary>
        Protected Overrides Function ItemsRemovedFromCache(LastRetrievedOn As Date) As List(Of Integer)

            Dim result As New List(Of Integer)

            Using CN = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using CMD = CN.Connection.CreateCommand

                    CMD.CommandType = CommandType.StoredProcedure
                    CMD.CommandText = "[crm].[getLeadIdsRemovedFromCache]"
                    CMD.CommandTimeout = Database.DefaultExtendedCommandTimeOut
                    CMD.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                    CMD.Parameters.AddWithValue("@LastRetrievalDate", LastRetrievedOn)
                    ' The Ids of the loaded items are converted to text and passed with a comma
                    ' separator as the table parameter, so items with Ids 4, 7 and 9 are sent as
                    ' those three values.
                    CMD.Parameters.AddTableParameter("@LeadIds", Me.ToList.Select(Function(obj) obj.Id.ToString).ToDelimeterSeparatedString(","))

                    ' Each returned row adds its SaleId as returned, and when no rows come back
                    ' the result is an empty list.
                    Using EDR = New ExtendedSafeDataReader(CMD.ExecuteReader)
                        Do While EDR.Read
                            result.Add(EDR.GetInteger("SaleId"))
                        Loop
                    End Using
                End Using
            End Using

            Return result
        End Function

#Region "Data Access"

        ''' <summary>
        ''' Called by CSLA .NET when returning a list of <see cref="LeadInfo"/> objects.
        ''' </summary>
        ''' <remarks>By default will return a completed list of Lead summary objects</remarks>
        Private Overloads Sub DataPortal_Fetch()
            ' Passes an empty date, so the detail fetch below leaves out @LastRetrievalDate.
            DataPortal_Fetch(New SingleCriteria(Of MyLeadInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of MyLeadInfoList, Date?))

            ' A read-only list refuses Add while IsReadOnly is True, and list-changed events are
            ' muted so no event fires for each added row; both are restored once loading ends.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using CN = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using CMD = CN.Connection.CreateCommand
                    CMD.CommandType = CommandType.StoredProcedure
                    CMD.CommandText = "[crm].[getLeadInfo]"
                    CMD.CommandTimeout = Database.DefaultExtendedCommandTimeOut
                    CMD.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)

                    ' The date is sent only when the caller supplied one; otherwise the procedure
                    ' receives only @UserId.
                    If criteria.Value.HasValue Then
                        CMD.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using EDR = New ExtendedSafeDataReader(CMD.ExecuteReader)

                        ' The reader is still on its first result set here. InitFields reads the
                        ' custom field definitions for the Lead type name from it before any
                        ' CustomFields object is fetched, both the list-level one below and the
                        ' per-row ones in Child_Fetch.
                        CustomFields(Of LeadInfo).InitFields(GetType(Lead).Name, EDR)

                        _ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of LeadInfo))()

                        ' Moves to the lead rows; without this call the loop below would still be
                        ' reading the first result set.
                        EDR.NextResult()

                        Do While EDR.Read
                            ' Each row becomes one LeadInfo, in the order the procedure returns
                            ' them, and a result set with no rows leaves the list empty.
                            MyBase.Add(LeadInfo.GetObject(EDR))
                        Loop

                    End Using
                End Using
            End Using

            ' Reached only when loading completes, and it locks the list again for callers.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

    <Serializable()>
    Public NotInheritable Class OpenLeadInfoList
        Inherits CalvefenReadOnlyListBase(Of OpenLeadInfoList, LeadInfo)
        Implements IExtendedPropertyInfoList

        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _ExtendedProperties
            End Get
        End Property

#Region "fields"

        Private _ExtendedProperties As ICustomFields

#End Region

        ''' <summary>
        ''' Initializes a new instance of the <see cref="OpenLeadInfoList"/> class.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            ' Simple initializer
        End Sub

#Region "Data Access"

        ''' <summary>
        ''' Called by CSLA .NET when returning a list of <see cref="LeadInfo"/> objects.
        ''' </summary>
        ''' <remarks>By default will return a completed list of Lead summary objects</remarks>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of OpenLeadInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of OpenLeadInfoList, Date?))

            IsReadOnly = False
            RaiseListChangedEvents = False

            Using CN = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using CMD = CN.Connection.CreateCommand
                    CMD.CommandType = CommandType.StoredProcedure
                    CMD.CommandText = "[crm].[getLeadInfo]"
                    CMD.CommandTimeout = Database.DefaultExtendedCommandTimeOut
                    ' Passing 0 here instead of the current user's Id is the only difference from
                    ' MyLeadInfoList's query.
                    CMD.Parameters.AddWithValue("@UserId", 0)

                    If criteria.Value.HasValue Then
                        CMD.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using EDR = New ExtendedSafeDataReader(CMD.ExecuteReader)

                        ' Keeps the same order as MyLeadInfoList: field definitions come from the
                        ' first result set, then NextResult is called, then the rows are read.
                        CustomFields(Of LeadInfo).InitFields(GetType(Lead).Name, EDR)

                        _ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of LeadInfo))()

                        EDR.NextResult()

                        Do While EDR.Read
                            MyBase.Add(LeadInfo.GetObject(EDR))
                        Loop

                    End Using
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
