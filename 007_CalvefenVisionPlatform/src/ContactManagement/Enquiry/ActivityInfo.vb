' Loads the activity history of one source object within a date range and exposes each activity as
' a read-only item. GetList wraps its arguments in a ViewCriteria and hands it to the data portal.
' The portal runs DataPortal_Fetch, which calls the stored procedure [crm].[getActivityHistory]
' with the current principal's UserId and the criteria values. It then calls
' ActivityInfo.GetObject once per result row. Each call goes through DataPortal.FetchChild into
' Child_Fetch, which copies the row's columns into registered properties. ActivityInfo also
' implements IEnquiryDetail, reporting itself by its own Id and a type mapped from its
' ActivityType, and returning zero or Nothing for the line and transaction members.
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Text
Imports Csla

Namespace ContactManagement.Enquiry

    ''' <summary>
    ''' Provides a history of all activities for a given source object
    ''' </summary>
    <Serializable()> _
    Public Class ActivityInfo
        Inherits CalvefenReadOnlyBase(Of ActivityInfo)
        Implements IEnquiryDetail


        ''' <summary>
        ''' Each value is held through a PropertyInfo registered once per type with a lambda naming
        ''' its property. Values are written only by LoadProperty in Child_Fetch, and the getters
        ''' read them back with GetProperty. Id overrides a base-class member and is filled from the
        ''' ActivityId column.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActivityNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ActivityNumber)
        ''' <summary>
        ''' Gets the activity number unique to this activity.
        ''' </summary>
        ''' <returns>The activity number.</returns>
        Public ReadOnly Property ActivityNumber() As String
            Get
                Return GetProperty(_ActivityNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the integer column ActivityTypeId rather than a text column. The ObjectType
        ''' member of the enquiry interface maps this value.
        ''' </summary>
        Private Shared ReadOnly _ActivityTypeProperty As PropertyInfo(Of ActivityType) = RegisterProperty(Of ActivityType)(Function(c) c.ActivityType)
        ''' <summary>
        ''' Gets the activity type.
        ''' </summary>
        ''' <returns>The activity type.</returns>
        Public ReadOnly Property ActivityType() As ActivityType
            Get
                Return GetProperty(_ActivityTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Taken from the text column named ActivityType. It can therefore differ in form from the
        ''' enum property above, which comes from ActivityTypeId.
        ''' </summary>
        Private Shared ReadOnly _ActivityTypeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ActivityTypeDescription)
        ''' <summary>
        ''' Gets the activity description.
        ''' </summary>
        ''' <returns>The activity description.</returns>
        Public ReadOnly Property ActivityTypeDescription() As String
            Get
                Return GetProperty(_ActivityTypeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActivityCategoryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ActivityCategoryCode)
        ''' <summary>
        ''' Gets the code of the category of the activity
        ''' </summary>
        ''' <returns>The activity category code.</returns>
        Public ReadOnly Property ActivityCategoryCode() As String
            Get
                Return GetProperty(_ActivityCategoryCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActivityCategoryDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ActivityCategoryDescription)
        ''' <summary>
        ''' Gets the description of the category of the activity
        ''' </summary>
        ''' <returns>The text description of the activity category</returns>
        Public ReadOnly Property ActivityCategoryDescription() As String
            Get
                Return GetProperty(_ActivityCategoryDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _SubjectProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Subject)
        ''' <summary>
        ''' Gets the short text description of the activity.
        ''' </summary>
        ''' <returns>The Activity Description.</returns>
        Public ReadOnly Property Subject() As String
            Get
                Return GetProperty(_SubjectProperty)
            End Get
        End Property

        Private Shared ReadOnly _StatusCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StatusCode)
        ''' <summary>
        ''' Gets an activity status code.
        ''' </summary>
        ''' <returns>The Activity Status Code.</returns>
        Public ReadOnly Property StatusCode() As String
            Get
                Return GetProperty(_StatusCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _StatusDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StatusDescription)
        ''' <summary>
        ''' Gets the activity status description.
        ''' </summary>
        ''' <returns>The activity status description.</returns>
        Public ReadOnly Property StatusDescription() As String
            Get
                Return GetProperty(_StatusDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _PriorityCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriorityCode)
        ''' <summary>
        ''' Gets the activity priority code.
        ''' </summary>
        ''' <returns>The priority code.</returns>
        Public ReadOnly Property PriorityCode() As String
            Get
                Return GetProperty(_PriorityCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _PriorityDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriorityDescription)
        ''' <summary>
        ''' Gets the activity priority code description.
        ''' </summary>
        ''' <returns>The activity priority description.</returns>
        Public ReadOnly Property PriorityDescription() As String
            Get
                Return GetProperty(_PriorityDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from an integer column of its own, so callers can order by priority without
        ''' interpreting PriorityCode.
        ''' </summary>
        Private Shared ReadOnly _PrioritySortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PrioritySortOrder)
        ''' <summary>
        ''' Gets the sort order of the activity priority.
        ''' </summary>
        ''' <returns>The priority sort order.</returns>
        Public ReadOnly Property PrioritySortOrder() As Integer
            Get
                Return GetProperty(_PrioritySortOrderProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the UserName column of the result set.
        ''' </summary>
        Private Shared ReadOnly _AssignedToDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssignedToDescription)
        ''' <summary>
        ''' Gets the description of the user the activity is assigned to.
        ''' </summary>
        ''' <returns>The assigned to description.</returns>
        Public ReadOnly Property AssignedToDescription() As String
            Get
                Return GetProperty(_AssignedToDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' StartedOn and CompletedOn are nullable and are read with GetNullableDateTime. CreatedOn
        ''' and LastModifiedOn are plain DateTime values read with GetDateTime.
        ''' </summary>
        Private Shared ReadOnly _StartedOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.StartedOn)
        ''' <summary>
        ''' Gets the date the activity was started on.
        ''' </summary>
        ''' <returns>The start date.</returns>
        Public ReadOnly Property StartedOn() As Date?
            Get
                Return GetProperty(_StartedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _CompletedOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.CompletedOn)
        ''' <summary>
        ''' Gets the date the activity was completed on
        ''' </summary>
        ''' <returns>The completed date.</returns>
        Public ReadOnly Property CompletedOn() As Date?
            Get
                Return GetProperty(_CompletedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        ''' <summary>
        ''' Gets the Name of the user that created the activity.
        ''' </summary>
        ''' <returns>The user name.</returns>
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        ''' <summary>
        ''' Gets the date on which the activity was created.
        ''' </summary>
        ''' <returns>The date created.</returns>
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        ''' <summary>
        ''' Gets the Name of the user that last modified the activity.
        ''' </summary>
        ''' <returns>The user name.</returns>
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.LastModifiedOn)
        ''' <summary>
        ''' Gets the date on which the activity was last modified.
        ''' </summary>
        ''' <returns>The date last modified.</returns>
        Public ReadOnly Property LastModifiedOn() As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the Description column, not from a column named Notes.
        ''' </summary>
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        ''' <summary>
        ''' Gets the text description of the activity.
        ''' </summary>
        ''' <returns>The activity notes.</returns>
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set only when the row has a non-null SupplierCode or CustomerCode. Otherwise it, and
        ''' PartyName, keep the property's default value.
        ''' </summary>
        Private Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyCode)
        ''' <summary>
        ''' Gets the code of the business party associated with this activity.
        ''' </summary>
        ''' <returns>Code of the business party.</returns>
        Public ReadOnly Property PartyCode() As String
            Get
                Return GetProperty(_PartyCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _PartyNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyName)
        ''' <summary>
        ''' Gets the name of the business party associated with this activity.
        ''' </summary>
        ''' <returns>The party name.</returns>
        Public ReadOnly Property PartyName() As String
            Get
                Return GetProperty(_PartyNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Always set during the fetch, to "Company", "Supplier" or "Customer", depending on which
        ''' party code columns are non-null.
        ''' </summary>
        Private Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyType)
        ''' <summary>
        ''' Gets the type of business party this activity is related to.
        ''' </summary>
        ''' <returns>The party type.</returns>
        Public ReadOnly Property PartyType() As String
            Get
                Return GetProperty(_PartyTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        ''' <summary>
        ''' Gets a value indicating the availability of an attachment to this activity.
        ''' </summary>
        ''' <returns>True when a document can be viewed.</returns>
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' Private, so instances are created only by the data portal, through GetObject and
        ''' FetchChild.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Call the DataPortal to load this item
        ''' </summary>
        Friend Overloads Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ActivityInfo
            ' FetchChild creates the item and runs Child_Fetch against the row the reader is
            ' currently on. The reader is not advanced here, so the caller must already have
            ' called Read; DataPortal_Fetch does this in its loop.
            Return DataPortal.FetchChild(Of ActivityInfo)(dr)
        End Function

        ''' <summary>
        ''' Retrieves the object data from the supplied datareader.
        ''' </summary>
        ''' <param name="edr">Datareader containing the objects data.</param>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Reads the current row by column name. Every name used here must exist in the stored
            ' procedure's result set, or the getter for that column will fail.
            With edr

                LoadProperty(_IdProperty, .GetInteger("ActivityId"))
                LoadProperty(_ActivityNumberProperty, .GetString("ActivityNumber"))
                ' The integer column is stored into the ActivityType-typed property, so its
                ' numbers must line up with the ActivityType enum values.
                LoadProperty(_ActivityTypeProperty, .GetInteger("ActivityTypeId"))
                LoadProperty(_ActivityTypeDescriptionProperty, .GetString("ActivityType"))
                LoadProperty(_ActivityCategoryCodeProperty, .GetString("CategoryCode"))
                LoadProperty(_ActivityCategoryDescriptionProperty, .GetString("CategoryDescription"))
                LoadProperty(_SubjectProperty, .GetString("Subject"))
                LoadProperty(_StatusCodeProperty, .GetString("StatusCode"))
                LoadProperty(_StatusDescriptionProperty, .GetString("StatusDescription"))
                LoadProperty(_PriorityCodeProperty, .GetString("PriorityCode"))
                LoadProperty(_PriorityDescriptionProperty, .GetString("PriorityDescription"))
                LoadProperty(_PrioritySortOrderProperty, .GetInteger("PrioritySortOrder"))
                LoadProperty(_AssignedToDescriptionProperty, .GetString("UserName"))
                LoadProperty(_StartedOnProperty, .GetNullableDateTime("StartedOn"))
                LoadProperty(_CompletedOnProperty, .GetNullableDateTime("CompletedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_NotesProperty, .GetString("Description"))
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

                ' Set the default first. If both the supplier and the customer columns are null,
                ' the party type stays "Company" and no party code or name is loaded.
                LoadProperty(_PartyTypeProperty, "Company")

                ' The supplier is checked before the customer. A row with SupplierCode "S1" and
                ' CustomerCode "C1" therefore ends with PartyCode "S1" and PartyType "Supplier".
                ' The customer columns are read only when SupplierCode is null.
                If Not .IsDBNull("SupplierCode") Then
                    LoadProperty(_PartyCodeProperty, .GetString("SupplierCode"))
                    LoadProperty(_PartyNameProperty, .GetString("SupplierName"))
                    LoadProperty(_PartyTypeProperty, "Supplier")

                ElseIf Not .IsDBNull("CustomerCode") Then
                    LoadProperty(_PartyCodeProperty, .GetString("CustomerCode"))
                    LoadProperty(_PartyNameProperty, .GetString("CustomerName"))
                    LoadProperty(_PartyTypeProperty, "Customer")
                End If

            End With

        End Sub

#Region " Enquiry Interface "

        ''' <summary>
        ''' These members are private and reachable only through an IEnquiryDetail reference. An
        ''' activity carries no line number, so this returns 0.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' There is no transaction type for an activity, so the nullable result is Nothing.
        ''' </summary>
        Private ReadOnly Property TransactionType As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 because no transaction id is associated with an activity.
        ''' </summary>
        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' No alternate transaction exists, so Nothing is returned.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 for the same reason as the alternate transaction type.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The enquiry identifies the activity itself, so the object id is the activity's own Id.
        ''' </summary>
        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                ' Maps four ActivityType values to the ObjectType values of the same names. Any
                ' other ActivityType matches no Case and leaves the getter without a Return, so
                ' Visual Basic yields the default ObjectType value.
                Select Case Me.ActivityType
                    Case Core.Enumerations.ActivityType.Remark : Return Core.Enumerations.ObjectType.Remark
                    Case Core.Enumerations.ActivityType.Email : Return Core.Enumerations.ObjectType.Email
                    Case Core.Enumerations.ActivityType.PhoneCall : Return Core.Enumerations.ObjectType.PhoneCall
                    Case Core.Enumerations.ActivityType.Task : Return Core.Enumerations.ObjectType.Task
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Activities have no audit number, so Nothing is returned.
        ''' </summary>
        Private ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 because there is no source order.
        ''' </summary>
        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 because there is no source order line.
        ''' </summary>
        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Read-only collection of ActivityInfo items. It is filled only by DataPortal_Fetch and
    ''' otherwise kept locked through IsReadOnly.
    ''' </summary>
    <Serializable()> _
    Public Class ActivityInfoList
        Inherits CalvefenReadOnlyListBase(Of ActivityInfoList, ActivityInfo)

        ''' <summary>
        ''' Carries the four filter values through the data portal. It is serializable so it can be
        ''' passed along with the fetch, and its fields are set only by the constructor.
        ''' </summary>
        <Serializable()> _
        Public NotInheritable Class ViewCriteria
            Inherits CriteriaBase

            Private _StartDate As Date
            Private _EndDate As Date
            Private _ObjectId As Integer
            Private _ObjectTypeId As ObjectType

            Public ReadOnly Property StartDate() As Date
                Get
                    Return _StartDate
                End Get
            End Property
            Public ReadOnly Property EndDate() As Date
                Get
                    Return _EndDate
                End Get
            End Property
            Public ReadOnly Property ObjectId() As Integer
                Get
                    Return _ObjectId
                End Get
            End Property
            Public ReadOnly Property ObjectTypeId() As ObjectType
                Get
                    Return _ObjectTypeId
                End Get
            End Property

            ''' <summary>
            ''' The argument order is object id, object type, start date, end date. This matches
            ''' GetList, which forwards its parameters in the same order.
            ''' </summary>
            Public Sub New(objectId As Integer, objectTypeId As ObjectType,
                           startDate As Date, endDate As Date)
                _StartDate = startDate
                _EndDate = endDate
                _ObjectId = objectId
                _ObjectTypeId = objectTypeId
            End Sub

        End Class

        ''' <summary>
        ''' Friend, so only code in this assembly can request a list. DataPortal.Fetch selects the
        ''' DataPortal_Fetch overload whose parameter type matches the ViewCriteria passed here.
        ''' </summary>
        Friend Overloads Shared Function GetList(objectId As Integer, objectType As ObjectType,
                                                    startDate As Date, endDate As Date) As ActivityInfoList

            Return DataPortal.Fetch(Of ActivityInfoList)(New ViewCriteria(objectId, objectType, startDate, endDate))

        End Function

        'Retrieve the collection of items from a dataportal call.
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ViewCriteria)

            ' The list is normally read-only, so it is unlocked here to allow Add during the load.
            ' It is locked again after the reader loop.
            Me.IsReadOnly = False

            ' Suppresses a ListChanged notification for every added row. Notifications are
            ' re-enabled once the load is finished.
            RaiseListChangedEvents = False

            ' Gets a connection manager for the Platform connection type. The Using block disposes
            ' it when the fetch ends.
            Using mgr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
              ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cm As SqlClient.SqlCommand = mgr.Connection.CreateCommand

                    cm.CommandType = CommandType.StoredProcedure
                    ' The command runs a stored procedure, so the parameter names below must match
                    ' its declared parameters.
                    cm.CommandText = "[crm].[getActivityHistory]"

                    ' The current principal's UserId is sent along with the four criteria values.
                    cm.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal().UserId)
                    cm.Parameters.AddWithValue("@ObjectId", criteria.ObjectId)
                    ' The enum is passed through AddWithValue, so its underlying value is what the
                    ' procedure receives.
                    cm.Parameters.AddWithValue("@ObjectType", criteria.ObjectTypeId)
                    ' Both dates are passed exactly as given in the criteria; no adjustment is
                    ' made here.
                    cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Wraps the raw reader so Child_Fetch can use named getters such as
                    ' GetNullableDateTime. The Using block closes it after the loop.
                    Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cm.ExecuteReader)

                        ' Each Read moves to the next row before GetObject copies it. An empty
                        ' result set leaves the list empty.
                        While edr.Read

                            ' Items are added in the order the stored procedure returns its rows.
                            Add(ActivityInfo.GetObject(edr))

                        End While

                    End Using

                End Using
            End Using

            ' Locks the list again so consumers cannot add or remove items.
            Me.IsReadOnly = True

            ' Re-enables change notifications that were turned off for the bulk load.
            RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' Private, so lists are obtained only through GetList and the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

    End Class

End Namespace
