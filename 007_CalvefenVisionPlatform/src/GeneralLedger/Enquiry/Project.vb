' A read-only enquiry object for one general ledger project, loaded by id through the CSLA data
' portal. DataPortal_Fetch sends one batched SQL command that returns two result sets: first the
' project row joined to its parent project, then the project's sub-projects. From these it fills
' the scalar fields, the display strings and the sub-project list. The related lists and history
' objects are not loaded during the fetch; each getter loads its value from Id the first time it
' is read and keeps it in the field manager. Custom view datasets are cached per viewer name for
' the life of the instance.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Data
Imports Calvefen.Vision.Platform.Core.DataConversion
Imports Calvefen.Vision.Platform.Core.Attributes
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.GeneralLedger.Enquiry
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace GeneralLedger.Enquiry
    ''' <summary>
    ''' The data portal moves fetched objects between tiers by serialization, so the class must be
    ''' serializable.
    ''' </summary>
    <Serializable()>
    Public Class Project
        Inherits CalvefenReadOnlyBase(Of Project)
        Implements Platform.Enquiry.ICustomViewData

#Region " Properties "

        ''' <summary>
        ''' Id is set only in DataPortal_Fetch, from the ProjectId column. Every lazy getter below
        ''' passes it to its loader, so those getters only give meaningful results on an instance
        ''' that has been fetched.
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

        ''' <summary>
        ''' The value is built from Code and Name, not from Description. For example, Code "A1" and
        ''' Name "Main" give "A1 (Main)".
        ''' </summary>
        Private Shared ReadOnly _ProjectCodeAndDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCodeAndDescription)
        Public ReadOnly Property ProjectCodeAndDescription() As String
            Get
                Return GetProperty(_ProjectCodeAndDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unlike the lazy lists below, this list is filled during the fetch from the second result
        ''' set of the same command.
        ''' </summary>
        Private Shared ReadOnly _SubProjectProperty As PropertyInfo(Of SubProjectInfoList) = RegisterProperty(Of SubProjectInfoList)(Function(c) c.SubProject)
        Public ReadOnly Property SubProject() As SubProjectInfoList
            Get
                Return GetProperty(_SubProjectProperty)
            End Get
        End Property

        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
        Public ReadOnly Property Name() As String
            Get
                Return GetProperty(_NameProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Private Shared ReadOnly _RemindersProperty As PropertyInfo(Of ReminderInfoList) = RegisterProperty(Of ReminderInfoList)(Function(c) c.Reminders)
        Public ReadOnly Property Reminders() As ReminderInfoList
            Get
                ' FieldExists stays false until LoadProperty runs, so the first read fetches the
                ' project's reminders and later reads return the stored list. If GetList throws,
                ' nothing is loaded, and the next read tries the fetch again.
                If Not FieldManager.FieldExists(_RemindersProperty) Then
                    LoadProperty(_RemindersProperty, ReminderInfoList.GetList(Me.Id, ReminderType.Project))
                End If
                Return GetProperty(_RemindersProperty)
            End Get
        End Property

        Private Shared ReadOnly _GeneralLedgerHistoryProperty As PropertyInfo(Of GeneralLedgerHistory) = RegisterProperty(Of GeneralLedgerHistory)(Function(c) c.GeneralLedgerHistory)
        Public ReadOnly Property GeneralLedgerHistory() As GeneralLedgerHistory
            Get
                If Not FieldManager.FieldExists(_GeneralLedgerHistoryProperty) Then
                    ' This is the same load-on-first-read pattern as Reminders. The history object
                    ' comes from the generic base's GetObject, keyed by this project's Id.
                    LoadProperty(_GeneralLedgerHistoryProperty, CalvefenGeneralBusinessBase(Of GeneralLedgerHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_GeneralLedgerHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreditorHistoryProperty As PropertyInfo(Of CreditorHistory) = RegisterProperty(Of CreditorHistory)(Function(c) c.CreditorHistory)
        Public ReadOnly Property CreditorHistory() As CreditorHistory
            Get
                If Not FieldManager.FieldExists(_CreditorHistoryProperty) Then
                    LoadProperty(_CreditorHistoryProperty, CalvefenGeneralBusinessBase(Of CreditorHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_CreditorHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _DebtorHistoryProperty As PropertyInfo(Of DebtorHistory) = RegisterProperty(Of DebtorHistory)(Function(c) c.DebtorHistory)
        Public ReadOnly Property DebtorHistory() As DebtorHistory
            Get
                If Not FieldManager.FieldExists(_DebtorHistoryProperty) Then
                    LoadProperty(_DebtorHistoryProperty, CalvefenGeneralBusinessBase(Of DebtorHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_DebtorHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobHistoryProperty As PropertyInfo(Of JobHistory) = RegisterProperty(Of JobHistory)(Function(c) c.JobHistory)
        Public ReadOnly Property JobHistory() As JobHistory
            Get
                If Not FieldManager.FieldExists(_JobHistoryProperty) Then
                    LoadProperty(_JobHistoryProperty, CalvefenGeneralBusinessBase(Of JobHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_JobHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _ParentProjectCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ParentProjectCodeDescription)
        Public ReadOnly Property ParentProjectCodeDescription() As String
            Get
                Return GetProperty(_ParentProjectCodeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectFinancialHistoryProperty As PropertyInfo(Of ProjectFinancialHistory) = RegisterProperty(Of ProjectFinancialHistory)(Function(c) c.ProjectFinancialHistory)
        Public ReadOnly Property ProjectFinancialHistory() As ProjectFinancialHistory
            Get
                If Not FieldManager.FieldExists(_ProjectFinancialHistoryProperty) Then
                    ' The type name is fully qualified here so that the call reaches the type's
                    ' shared GetObject and not this instance's property of the same name.
                    LoadProperty(_ProjectFinancialHistoryProperty, GeneralLedger.Enquiry.ProjectFinancialHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_ProjectFinancialHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ProjectExtendedPropertyInfoList) = RegisterProperty(Of ProjectExtendedPropertyInfoList)(Function(c) c.ExtendedProperties)
        Public ReadOnly Property ExtendedProperties() As ProjectExtendedPropertyInfoList
            Get
                If Not FieldManager.FieldExists(_ExtendedPropertiesProperty) Then
                    ' The extended properties list is loaded once per instance, on first read.
                    LoadProperty(_ExtendedPropertiesProperty, ProjectExtendedPropertyInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' One backing field serves three getters: ClearChangeLogHistory, ChangeLog and
        ''' ChangeLogHistory. Whichever is read first loads the list, and the others reuse it.
        ''' </summary>
        Private Shared ReadOnly _ChangeLogProperty As PropertyInfo(Of ProjectChangeLogInfoList) = RegisterProperty(Of ProjectChangeLogInfoList)(Function(c) c.ChangeLogHistory)
        Public ReadOnly Property ClearChangeLogHistory() As String
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ProjectChangeLogInfoList.GetList(Id))
                End If
                ' This returns a string member of the loaded change log list, not the list itself.
                Return GetProperty(_ChangeLogProperty).ClearChangeLogHistory
            End Get
        End Property

        Public ReadOnly Property ChangeLog() As String
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ProjectChangeLogInfoList.GetList(Id))
                End If
                ' The log text is requested in descending order from the same cached list.
                Return GetProperty(_ChangeLogProperty).GetLog(Common.Enquiry.ChangeLogInfoList(Of ProjectChangeLogInfoList).ChangeLogOrder.Descending)
            End Get
        End Property

        Public ReadOnly Property ChangeLogHistory() As ProjectChangeLogInfoList
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ProjectChangeLogInfoList.GetList(Id))
                End If
                Return GetProperty(_ChangeLogProperty)
            End Get
        End Property

        ''' <summary>
        ''' LastModifiedOn and CreatedOn are display strings combining a user and a date. They are
        ''' set once during the fetch, not stored as dates.
        ''' </summary>
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn() As String
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn() As String
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _DocumentStoreProperty As PropertyInfo(Of DocumentStoreInfoList) = RegisterProperty(Of DocumentStoreInfoList)(Function(c) c.DocumentStore)
        Public ReadOnly Property DocumentStore() As DocumentStoreInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentStoreProperty) Then
                    ' Documents are looked up by this Id together with the
                    ' Platform.GeneralLedger.Project type, not this enquiry type.
                    LoadProperty(_DocumentStoreProperty, DocumentStoreInfoList(Of DocumentStoreInfoList).GetList(Me.Id, GetType(Platform.GeneralLedger.Project)))
                End If
                Return GetProperty(_DocumentStoreProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectCaseFileHistoryProperty As PropertyInfo(Of ProjectCaseFileHistory) = RegisterProperty(Of ProjectCaseFileHistory)(Function(c) c.CaseFileHistory)
        Public ReadOnly Property CaseFileHistory() As ProjectCaseFileHistory
            Get
                If Not FieldManager.FieldExists(_ProjectCaseFileHistoryProperty) Then
                    ' The case file history is loaded through the generic base's GetObject on
                    ' first read.
                    LoadProperty(_ProjectCaseFileHistoryProperty, CalvefenGeneralBusinessBase(Of ProjectCaseFileHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_ProjectCaseFileHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' The cache is per instance and entries are never removed. A DataSet is fetched once per
        ''' viewer name for as long as this object lives.
        ''' </summary>
        Private _customViewData As New Dictionary(Of String, DataSet)

#End Region

#Region " Core "

        Private Sub CallbackMethod(Of T)(sender As Object, e As DataPortalResult(Of T))

        End Sub

        ''' <summary>
        ''' The constructor is private so that instances are created by the data portal through
        ''' GetObject.
        ''' </summary>
        Private Sub New()

        End Sub
#End Region


        Public Shared Function GetObject(ByVal Id As Integer) As Project
            ' The id is wrapped in a SingleCriteria, so the portal calls the DataPortal_Fetch
            ' overload that takes that criteria type. If no project row exists, the caller
            ' receives a DoesNotExistException.
            Return DataPortal.Fetch(Of Project)(New SingleCriteria(Of Project, Integer)(Id))
        End Function

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Project, Integer))

            ' Both the connection manager and the command are disposed by Using blocks when the
            ' fetch ends, including when it throws.
            Using mgr = Platform.Core.Data.ConnectionManager.GetCompanyManager(Platform.Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' The placeholders expand as follows: {0} is the table, {1} to {3} are the
                    ' parent columns, {4} is ProjectId and {5} is ParentProjectId. The join
                    ' therefore matches P.ParentProjectId to Parent.ProjectId. Because it is a
                    ' LEFT JOIN, a project with no parent is still returned, with empty parent
                    ' columns.
                    cmd.CommandText = String.Format("SELECT P.*, Parent.{1} AS ParentCode, Parent.{2} AS ParentName, Parent.{3} AS ParentDescription" & _
                                                    " FROM {0} P " & _
                                                    " LEFT JOIN {0} Parent " & _
                                                    " ON P.{5} = Parent.{4}" & _
                                                    " WHERE P.{4} = @ProjectId", "[gl].[Project]", "Code", "Name", "Description", "ProjectId", "ParentProjectId")

                    'Sub Projects
                    cmd.CommandText &= " SELECT pj.projectid, pjHeader.code, pjHeader.name FROM gl.project pj " & _
                                       " LEFT OUTER JOIN gl.Project pjHeader on pj.ProjectId = pjHeader.ParentProjectId " & _
                                       " WHERE ISNULL(pjHeader.ProjectId,0) > 0 AND pj.ProjectId = @ProjectId AND ISNULL(PJ.ParentProjectId,0) = 0"

                    ' The appended second SELECT shares this single parameter and returns the
                    ' projects whose ParentProjectId is this project. It returns them only when
                    ' this project is itself top level, meaning its ParentProjectId is null or 0.
                    ' The ISNULL(pjHeader.ProjectId,0) > 0 filter drops the outer-join row that
                    ' appears when there are no children.
                    cmd.Parameters.AddWithValue("@ProjectId", criteria.Value)
                    ' Both result sets are read through this one reader, so the sub-project list
                    ' must be built before the Using block ends.
                    Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With sdr
                            ' An empty first result set means the id does not exist. The exception
                            ' is raised before any property is loaded.
                            If Not .Read Then
                                Throw New Platform.Core.Exception.DoesNotExistException(GetType(Project))
                            End If

                            LoadProperty(_IdProperty, .GetInteger("ProjectId"))

                            ' Code and description are kept in locals because code is used again
                            ' to build the combined display string.
                            Dim code As String = .GetString("Code")
                            Dim description As String = .GetString("Description")
                            LoadProperty(_CodeProperty, code)
                            LoadProperty(_DescriptionProperty, description)

                            LoadProperty(_ProjectCodeAndDescriptionProperty, String.Format("{0} ({1})", code, .GetString("Name")))
                            LoadProperty(_NameProperty, .GetString("Name"))
                            LoadProperty(_NotesProperty, .GetString("Notes"))
                            LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))

                            ' The {1:d} format gives the short date pattern of the current
                            ' culture, so the text looks like "user - short date".
                            LoadProperty(_CreatedOnProperty, String.Format("{0} - {1:d}", .GetString("CreatedBy"), .GetDateTime("CreatedOn")))
                            LoadProperty(_LastModifiedOnProperty, String.Format("{0} - {1:d}", .GetString("LastModifiedBy"), .GetDateTime("LastModifiedOn")))

                            Dim parentProjectCode As String = .GetString("ParentCode")
                            ' A code that is empty or only whitespace is treated as no parent and
                            ' shown as "None". Otherwise the result has the form "code (
                            ' description ) ", with a trailing space. It uses the parent's
                            ' Description, while ProjectCodeAndDescription uses Name.
                            If parentProjectCode.Trim.Length.Equals(0) Then
                                parentProjectCode = "None"
                            Else
                                parentProjectCode = String.Format("{0} ( {1} ) ", parentProjectCode, .GetString("ParentDescription"))
                            End If

                            LoadProperty(_ParentProjectCodeDescriptionProperty, parentProjectCode)

                            'Get Sub Projects
                            .NextResult()

                            ' NextResult has moved the reader to the sub-project rows, and GetList
                            ' consumes them from the same reader. For a project that has a parent,
                            ' this result set is always empty, so the list has no items.
                            LoadProperty(_SubProjectProperty, SubProjectInfoList.GetList(sdr))

                        End With
                    End Using

                End Using

            End Using

        End Sub

#Region "Custom View"

        ''' <summary>
        ''' The cache is keyed only by info.Name. A later call with the same name returns the stored
        ''' DataSet even if other fields of info differ, and the data is loaded with this project's
        ''' Id.
        ''' </summary>
        Public Function GetCustomViewData(info As Platform.Admin.ExternalDataViewerInfo) As DataSet Implements Platform.Enquiry.ICustomViewData.GetCustomViewData

            If Not _customViewData.ContainsKey(info.Name) Then
                _customViewData.Add(info.Name, Platform.Enquiry.CustomView.GetCustomViewData(info, Id))
            End If

            ' After the check above, the key is always present, so this lookup cannot fail for the
            ' given name.
            Return _customViewData.Item(info.Name)

        End Function

#End Region

    End Class

End Namespace

Namespace GeneralLedger.Enquiry
    ''' <summary>
    ''' This class holds the name of a stored routine and its parameter name as constants. The fetch
    ''' above builds its SQL inline and does not read these constants.
    ''' </summary>
    Public Class GET_PROJECT_ENQUIRY

        Public Const ROUTINE_NAME As String = "[gl].[getProjectEnquiry]"

        Public Class PARAMETERS
            Public Const ACCOUNT_ID As String = "@ProjectId"
        End Class

    End Class
End Namespace
