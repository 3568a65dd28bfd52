' Provides read-only views of service request templates, loaded from the platform database through
' the Csla data portal. The detail object is fetched by id, or by code after a scalar query turns
' the code into an id, and reads a single row from a stored procedure. Its priority, status,
' department, request type and area are kept as integer ids and looked up in a shared detail cache
' on each read. Two list classes call the same template-info stored procedure, optionally filtered
' by a last-retrieval date, and build one child per row: plain info items in one list and lookup
' items in the other. Each list fetch unlocks the list and silences change events while filling,
' then turns both back on.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common

Namespace Service

    ''' <summary>
    ''' Full read-only view of one template, including the related-entity ids. IsValid is True only
    ''' when the fetch found a row. When no row is found, every property keeps its default, so Id is
    ''' 0 and IsValid is False.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class RequestTemplateDetailInfo
        Inherits CalvefenReadOnlyBase(Of RequestTemplateDetailInfo)

#Region " Business Methods "

        ''' <summary>
        ''' Registered properties are written only through LoadProperty in DataPortal_Fetch, so
        ''' callers see values exactly as the reader returned them.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Int32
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

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property
        ''' <summary>
        ''' This is a raw id. Unlike the related-entity properties below, it is not resolved through
        ''' the cache.
        ''' </summary>
        Private Shared ReadOnly _ServiceActionTemplateProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.ServiceActionTemplate)
        Public ReadOnly Property ServiceActionTemplate() As Int32
            Get
                Return GetProperty(_ServiceActionTemplateProperty)
            End Get
        End Property
        Private Shared ReadOnly _IssueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Issue)
        Public ReadOnly Property Issue() As String
            Get
                Return GetProperty(_IssueProperty)
            End Get
        End Property
        Private Shared ReadOnly _ResolutionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Resolution)
        Public ReadOnly Property Resolution() As String
            Get
                Return GetProperty(_ResolutionProperty)
            End Get
        End Property
        ''' <summary>
        ''' Only the integer id is stored. The getter asks DetailInfoCache for the matching
        ''' PriorityDetailInfo on every read, so the returned object comes from the cache at that
        ''' moment and is not kept on this instance.
        ''' </summary>
        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Priority)
        Public ReadOnly Property Priority() As PriorityDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of PriorityDetailInfo)(GetProperty(_PriorityProperty))
            End Get
        End Property

        ''' <summary>
        ''' The status, department, request type and area getters below follow the same pattern as
        ''' Priority: a stored id resolved through the cache for the matching detail type on each
        ''' access.
        ''' </summary>
        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Status)
        Public ReadOnly Property Status() As StatusDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of StatusDetailInfo)(GetProperty(_StatusProperty))
            End Get
        End Property
        Private Shared ReadOnly _DepartmentProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Department)
        Public ReadOnly Property Department() As DepartmentDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of DepartmentDetailInfo)(GetProperty(_DepartmentProperty))
            End Get

        End Property

        Private Shared ReadOnly _RequestTypeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.RequestType)
        Public ReadOnly Property RequestType() As RequestTypeDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of RequestTypeDetailInfo)(GetProperty(_RequestTypeProperty))
            End Get
        End Property

        Private Shared ReadOnly _AreaProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Area)
        Public ReadOnly Property Area() As AreaDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of AreaDetailInfo)(GetProperty(_AreaProperty))
            End Get
        End Property
        ''' <summary>
        ''' Lets callers tell a found template from an empty shell. The value stays at its default
        ''' False unless DataPortal_Fetch reads a row.
        ''' </summary>
        Private Shared ReadOnly _IsValidProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsValid)
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return GetProperty(_IsValidProperty)
            End Get
        End Property
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The private constructor forces creation through the data portal factory methods.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub
        ''' <summary>
        ''' Wraps the id in a SingleCriteria and hands it to the data portal, which routes it to the
        ''' DataPortal_Fetch overload taking that criteria type.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Int32) As RequestTemplateDetailInfo
            Return DataPortal.Fetch(Of RequestTemplateDetailInfo)(New SingleCriteria(Of RequestTemplateDetailInfo, Int32)(Id))
        End Function

        ''' <summary>
        ''' Lookup by code takes two round trips: a scalar query for the id, then the normal fetch
        ''' by id.
        ''' </summary>
        Public Shared Function GetObject(ByVal code As String) As RequestTemplateDetailInfo

            ' Code travels as the @Code parameter; the table and column names are fixed strings
            ' formatted into the text. When no template has the code, the Nullable result is empty
            ' and GetValueOrDefault(0) passes 0 to the id overload. For example, an unknown code
            ' becomes GetObject(0), which is then fetched like any other id.
            Return GetObject(ScalarCommand.Execute(Of Nullable(Of Int32))(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "ServiceRequestTemplateId", "[sv].[ServiceRequestTemplate]", "Code"), "@Code", code).GetValueOrDefault(0))

        End Function
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Runs the stored procedure for the criteria id and loads only the first row. Any extra
        ''' rows are ignored. When there is no row, nothing is loaded and IsValid stays False.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of RequestTemplateDetailInfo, Int32))

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = ctx.Connection.CreateCommand()
                    cm.CommandType = CommandType.Text
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[sv].[getServiceRequestTemplate]"
                    cm.Parameters.AddWithValue("@ServiceRequestTemplateId", criteria.Value)

                    Using sdr = New ExtendedSafeDataReader(cm.ExecuteReader)
                        With sdr
                            If .Read Then
                                ' IsValid is set as soon as a row exists, before the column reads
                                ' below.
                                LoadProperty(_IsValidProperty, True)
                                LoadProperty(_IdProperty, .GetInteger("ServiceRequestTemplateId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                ' Related entities are stored here as ids. The matching public
                                ' properties resolve them through the cache only when they are
                                ' read.
                                LoadProperty(_PriorityProperty, sdr.GetInteger("PriorityId"))
                                LoadProperty(_AreaProperty, sdr.GetInteger("AreaId"))
                                LoadProperty(_DepartmentProperty, sdr.GetInteger("DepartmentId"))
                                LoadProperty(_RequestTypeProperty, sdr.GetInteger("RequestTypeId"))
                                LoadProperty(_StatusProperty, sdr.GetInteger("StatusId"))
                                LoadProperty(_IssueProperty, .GetString("Issue"))
                                LoadProperty(_ResolutionProperty, .GetString("Resolution"))
                                LoadProperty(_ServiceActionTemplateProperty, .GetInteger("ServiceActionTemplateId"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class
    ''' <summary>
    ''' Lightweight four-field view of a template, used as a list item. It keeps plain backing
    ''' fields instead of registered properties, and those fields are filled only by Child_Fetch.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class RequestTemplateInfo
        Inherits CalvefenReadOnlyBase(Of RequestTemplateInfo)

#Region " Business Methods "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _Active As Boolean
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property
#End Region

#Region " Factory Methods "

        Private Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Called by RequestTemplateInfoList once per row, with the reader already on the current
        ''' row. FetchChild routes the call to Child_Fetch below.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As RequestTemplateInfo
            Return DataPortal.FetchChild(Of RequestTemplateInfo)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads columns from the current row only and never advances the reader. Moving between
        ''' rows is left to the loop in the list's fetch.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("ServiceRequestTemplateId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only collection of RequestTemplateInfo items. Its only fetch path is the stored
    ''' procedure call below.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class RequestTemplateInfoList
        Inherits CalvefenReadOnlyListBase(Of RequestTemplateInfoList, RequestTemplateInfo)


#Region " Factory Methods "

        Private Sub New()
            ' prevent direct creation
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of RequestTemplateInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of RequestTemplateInfoList, Nullable(Of DateTime)))
            ' The list is read-only outside fetching, so it must be unlocked before Add will
            ' accept items. Change events are switched off so that adding many rows raises no
            ' per-item notifications.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cm = ctx.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[sv].[getServiceRequestTemplateInfo]"

                    ' @LastRetrievalDate is added only when a date is supplied. Leaving it out
                    ' lets the procedure apply whatever it does when that parameter is absent.
                    If criteria.Value.HasValue Then

                        cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using sdr = New ExtendedSafeDataReader(cm.ExecuteReader)
                        While sdr.Read

                            ' Item
                            Me.Add(RequestTemplateInfo.GetObject(sdr))

                        End While
                    End Using
                End Using
            End Using

            ' Restores the read-only state and event raising once every row has been added.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
    ''' <summary>
    ''' Same four columns as RequestTemplateInfo, but exposed through ILookupInfo, IComboCheckedList
    ''' and IWebLookupInfo so the same item can feed lookup, reporting combo and web lookup
    ''' consumers.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class RequestTemplateLookupInfo
        Inherits CalvefenReadOnlyBase(Of RequestTemplateLookupInfo)
        Implements ILookupInfo, Calvefen.Vision.Platform.Reporting.IComboCheckedList, IWebLookupInfo
#Region " Business Methods "

        Private _Id As Integer
        ''' <summary>
        ''' One property satisfies the Id member of all three interfaces, so every consumer sees the
        ''' same value.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, Calvefen.Vision.Platform.Reporting.IComboCheckedList.Id, IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String Implements ILookupInfo.Code, Calvefen.Vision.Platform.Reporting.IComboCheckedList.Code, IWebLookupInfo.Code
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String Implements ILookupInfo.Description, Calvefen.Vision.Platform.Reporting.IComboCheckedList.Description, IWebLookupInfo.Description
            Get
                Return _Description
            End Get
        End Property

        Private _Active As Boolean
        ''' <summary>
        ''' Active maps only to IComboCheckedList and IWebLookupInfo; ILookupInfo is given no Active
        ''' member here.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements Calvefen.Vision.Platform.Reporting.IComboCheckedList.Active, IWebLookupInfo.Active
            Get
                Return _Active
            End Get
        End Property
#End Region

#Region " Factory Methods "

        Private Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Called by RequestTemplateLookupInfoList for each row, with the reader positioned on that
        ''' row; the data portal then invokes Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As RequestTemplateLookupInfo
            Return DataPortal.FetchChild(Of RequestTemplateLookupInfo)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Column names match RequestTemplateInfo.Child_Fetch, because both read rows from the same
        ''' stored procedure.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("ServiceRequestTemplateId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Lookup counterpart of RequestTemplateInfoList. It uses the same procedure and the same
    ''' optional date filter, but builds RequestTemplateLookupInfo items.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class RequestTemplateLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of RequestTemplateLookupInfoList, RequestTemplateLookupInfo)


#Region " Factory Methods "

        Private Sub New()
            ' prevent direct creation
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of RequestTemplateLookupInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        ''' <summary>
        ''' Mirrors RequestTemplateInfoList's fetch step for step: unlock and silence, add one child
        ''' per reader row, then relock and re-enable events.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of RequestTemplateLookupInfoList, Nullable(Of DateTime)))
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cm = ctx.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[sv].[getServiceRequestTemplateInfo]"

                    ' The date filter is optional and is sent only when the criteria carries a
                    ' value.
                    If criteria.Value.HasValue Then

                        cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using sdr = New ExtendedSafeDataReader(cm.ExecuteReader)
                        While sdr.Read

                            ' Item
                            Me.Add(RequestTemplateLookupInfo.GetObject(sdr))

                        End While
                    End Using
                End Using
            End Using

            ' Both flags are restored after the connection is released, leaving the list locked
            ' for callers.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
