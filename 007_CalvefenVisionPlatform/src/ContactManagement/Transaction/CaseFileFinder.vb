' Drives a case-file search: CaseFileFinder holds the filter values, CaseFileFinderInfoList runs
' the [crm].[getCaseFileFinder] stored procedure with them, and CaseFileFinderInfo turns each
' result row into a read-only entry with a Selected flag. The CaseFiles property loads lazily. Its
' first read stores an empty list without a query. A query runs only when a later read finds the
' stored list set to Nothing, which is what ResetTransactions does. So a caller sets the filter
' properties, calls ResetTransactions, then reads CaseFiles. The finder is never persisted,
' because Save throws.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Activation
Imports Calvefen.Vision.Platform.ContactManagement.Configuration
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.DocumentManagement
Imports Calvefen.Vision.Platform.DocumentManagement.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Services.Workflow
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Commands

Namespace ContactManagement.Transaction


    ''' <summary>
    ''' Filter holder and result cache for the case-file search; its state is the seven filter
    ''' properties plus the cached CaseFiles list.
    ''' </summary>
    <Serializable()> _
    Public Class CaseFileFinder
        Inherits CalvefenBusinessBase(Of CaseFileFinder)


#Region " Business Properties & Methods "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Nothing for an Integer is 0, so every finder instance reports the same Id.
                Return Nothing
            End Get
        End Property


        Public Property Customer As Integer
            Get
                Return GetProperty(_CustomerProperty)
            End Get
            Set(value As Integer)
                SetProperty(_CustomerProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Customer)

        Public Property Supplier As Integer
            Get
                Return GetProperty(_SupplierProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SupplierProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Supplier)

        Public Property TransactionDate As Nullable(Of DateTime)
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Nullable(Of DateTime))
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.TransactionDate)


        Public Property Category As Integer
            Get
                Return GetProperty(_CaseFileTypeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_CaseFileTypeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CaseFileTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Category)

        ''' <summary>
        ''' Status and Users are kept as single strings and are handed unchanged to
        ''' AddTableParameter when the list is fetched.
        ''' </summary>
        Public Property Status As String
            Get
                Return GetProperty(_CaseFileStatusProperty)
            End Get
            Set(value As String)
                SetProperty(_CaseFileStatusProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CaseFileStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Status)

        Public Property Users As String
            Get
                Return GetProperty(_UsersProperty)
            End Get
            Set(value As String)
                SetProperty(_UsersProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _UsersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Users)

        ''' <summary>
        ''' At fetch time any * in the term becomes the SQL wildcard %, and a null or
        ''' whitespace-only term is sent as DBNull.
        ''' </summary>
        Public Property SearchTerm As String
            Get
                Return GetProperty(_SearchTermProperty)
            End Get
            Set(value As String)
                SetProperty(_SearchTermProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SearchTermProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SearchTerm)


        ''' <summary>
        ''' Three states. A field that was never created gets an empty list with no database call. A
        ''' field holding Nothing triggers a fetch with the current filters. A field holding a list
        ''' returns it as is, so changing filters alone never queries again.
        ''' </summary>
        Public ReadOnly Property CaseFiles As CaseFileFinderInfoList
            Get
                If FieldManager.FieldExists(_CaseFilesProperty) = False Then
                    LoadProperty(_CaseFilesProperty, CaseFileFinderInfoList.NewList())
                Else
                    If ReadProperty(_CaseFilesProperty) Is Nothing Then
                        ' The filters are read at this moment, so the values set before this read
                        ' are the ones the query uses.
                        LoadProperty(_CaseFilesProperty, CaseFileFinderInfoList.GetList(Customer, Supplier, TransactionDate, Category, Status, Users, SearchTerm))
                    End If
                End If
                Return ReadProperty(_CaseFilesProperty)
            End Get
        End Property
        Private Shared ReadOnly _CaseFilesProperty As PropertyInfo(Of CaseFileFinderInfoList) = RegisterProperty(Of CaseFileFinderInfoList)(Function(c) c.CaseFiles)

        Public Function GetTransactionSelection() As CaseFileFinderInfoList
            Return Nothing
        End Function

        ''' <summary>
        ''' Cannot save this transaction finder object
        ''' </summary>
        Public Overrides Function Save() As CaseFileFinder

            Throw New NotImplementedException("The casefile finder class cannot be saved")

        End Function

        ''' <summary>
        ''' Storing Nothing through SetProperty makes the field exist with an empty value, so the
        ''' next CaseFiles read takes the fetch branch rather than the empty-list branch.
        ''' </summary>
        Public Sub ResetTransactions()
            SetProperty(_CaseFilesProperty, Nothing)
            ' Raises PropertyChanged with an empty property name so bound views re-read every
            ' property, including CaseFiles, which then runs the query.
            OnUnknownPropertyChanged()
        End Sub


#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so instances are created only through NewObject and the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates a fresh finder through the CSLA data portal; CaseFiles stays unloaded until its
        ''' first read.
        ''' </summary>
        Public Shared Function NewObject() As CaseFileFinder
            Return DataPortal.Create(Of CaseFileFinder)()
        End Function

#End Region

    End Class


    ''' <summary>
    ''' Read-only result row; only Selected can be changed, letting a screen mark which case files
    ''' the user picked.
    ''' </summary>
    <Serializable()> _
    Public Class CaseFileFinderInfo
        Inherits CalvefenGeneralBusinessBase(Of CaseFileFinderInfo)


#Region " Business Properties & Methods "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property ObjectType As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)

        ''' <summary>
        ''' ToString("g") gives the enum member name, or its number if the value is undefined, and
        ''' ToFriendlyName then reformats that text for display.
        ''' </summary>
        Public ReadOnly Property ObjectTypeName As String
            Get
                Return ObjectType.ToString("g").ToFriendlyName()
            End Get
        End Property

        Public ReadOnly Property Account As String
            Get
                Return GetProperty(_AccountProperty)
            End Get
        End Property
        Private Shared ReadOnly _AccountProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Account)

        Public ReadOnly Property CreatedOn As Nullable(Of DateTime)
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.CreatedOn)

        Public ReadOnly Property CaseFileNumber As String
            Get
                Return GetProperty(_CaseFileNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _CaseFileNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CaseFileNumber)

        Public ReadOnly Property Subject As String
            Get
                Return GetProperty(_SubjectProperty)
            End Get
        End Property
        Private Shared ReadOnly _SubjectProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Subject)


        Public Property Selected As Boolean
            Get
                Return GetProperty(_SelectedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_SelectedProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SelectedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Selected)

#End Region


#Region " Primary Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Common DAL Methods "

        ''' <summary>
        ''' Called once per row while the list walks the reader; FetchChild creates the child and
        ''' passes the reader to Child_Fetch, which reads only the current row and does not advance
        ''' it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CaseFileFinderInfo
            Return DataPortal.FetchChild(Of CaseFileFinderInfo)(dr)
        End Function

        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                LoadProperty(_IdProperty, .GetInteger("CaseFileId"))
                LoadProperty(_CaseFileNumberProperty, .GetString("CaseFileNumber"))
                LoadProperty(_SubjectProperty, .GetString("Subject"))
                LoadProperty(_CreatedOnProperty, .GetValue("CreatedOn"))
                ' The account code and name come from two columns and are merged into one display
                ' string by FormatCodeAndDescription.
                LoadProperty(_AccountProperty, CommonCommands.FormatCodeAndDescription(.GetString("AccountCode"), .GetString("AccountName")))
                ' Fixed to CaseFile for every row rather than read from a column.
                LoadProperty(_ObjectTypeProperty, ObjectType.CaseFile)
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Result list for CaseFileFinder, filled either empty through NewList or by query through
    ''' GetList.
    ''' </summary>
    <Serializable()>
    Public Class CaseFileFinderInfoList
        Inherits CalvefenBusinessListBase(Of CaseFileFinderInfoList, CaseFileFinderInfo)

#Region " Service methods "

        Private Sub New()
        End Sub

        Friend Shared Function NewList() As CaseFileFinderInfoList
            Return DataPortal.Create(Of CaseFileFinderInfoList)()
        End Function


        ''' <summary>
        ''' Fetch the list of transactions that are selectable
        ''' </summary>
        Friend Shared Function GetList(Customer As Integer, Supplier As Integer, TransactionDate As Nullable(Of DateTime), CaseFileType As Integer, CaseFileStatus As String, Users As String, SearchTerm As String) As CaseFileFinderInfoList
            ' Packs the filters into a serializable FilterCriteria so the data portal can route
            ' the call to DataPortal_Fetch below.
            Return DataPortal.Fetch(Of CaseFileFinderInfoList)(New FilterCriteria(Customer, Supplier, TransactionDate, CaseFileType, CaseFileStatus, Users, SearchTerm))
        End Function


        Private Overloads Sub DataPortal_Fetch(criteria As FilterCriteria)
            ' List-changed notifications are off while rows are added, so bound controls get no
            ' event per row; they are switched back on after the reader and connection are
            ' disposed.
            RaiseListChangedEvents = False
            ' Opens the platform connection through ConnectionManager; the Using block disposes it
            ' when the fetch ends.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getCaseFileFinder]"
                    cmd.Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                    cmd.Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
                    ' IIf returns Object, so a date with no value is sent as DBNull and the
                    ' procedure receives SQL NULL.
                    cmd.Parameters.AddWithValue("@TransactionDate", IIf(criteria.TransactionDate.HasValue, criteria.TransactionDate, DBNull.Value))
                    ' Example: "smi*th" is sent as "smi%th", while a null, empty or blank term
                    ' goes as DBNull; CObj gives both branches of If the common type Object.
                    cmd.Parameters.AddWithValue("@SearchCriteria", If(String.IsNullOrWhiteSpace(criteria.SearchTerm), CObj(DBNull.Value), criteria.SearchTerm.Replace("*", "%")))
                    cmd.Parameters.AddWithValue("@Category", criteria.Category)
                    ' Status and Users go through AddTableParameter instead of AddWithValue.
                    cmd.Parameters.AddTableParameter("@Status", criteria.Status)
                    cmd.Parameters.AddTableParameter("@Users", criteria.Users)

                    ' Rows are added in the order the procedure returns them; an empty result
                    ' leaves the list empty.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(CaseFileFinderInfo.GetObject(dr))
                        End While
                    End Using
                End Using

            End Using
            RaiseListChangedEvents = True
        End Sub

#End Region

#Region " Filter Class "

        ''' <summary>
        ''' Immutable carrier of the filter values; Serializable so it can cross the data portal.
        ''' </summary>
        <Serializable>
        Private Class FilterCriteria
            Inherits CriteriaBase

            Public ReadOnly Property CustomerId As Integer
                Get
                    Return _CustomerId
                End Get
            End Property
            Private _CustomerId As Integer

            Public ReadOnly Property SupplierId As Integer
                Get
                    Return _SupplierId
                End Get
            End Property
            Private _SupplierId As Integer

            Public ReadOnly Property TransactionDate As Nullable(Of DateTime)
                Get
                    Return _TransactionDate
                End Get
            End Property
            Private _TransactionDate As Nullable(Of DateTime)

            Public ReadOnly Property Category As Integer
                Get
                    Return _Category
                End Get
            End Property
            Private _Category As Integer

            Public ReadOnly Property Status As String
                Get
                    Return _Status
                End Get
            End Property
            Private _Status As String

            Public ReadOnly Property Users As String
                Get
                    Return _Users
                End Get
            End Property
            Private _Users As String

            Public ReadOnly Property SearchTerm As String
                Get
                    Return _SearchTerm
                End Get
            End Property
            Private _SearchTerm As String

            ''' <summary>
            ''' The parameter names differ from the properties: CaseFileType is stored as Category
            ''' and CaseFileStatus as Status.
            ''' </summary>
            Public Sub New(CustomerId As Integer, SupplierId As Integer, TransactionDate As Nullable(Of DateTime), CaseFileType As Integer, CaseFileStatus As String, Users As String, SearchTerm As String)
                _CustomerId = CustomerId
                _SupplierId = SupplierId
                _TransactionDate = TransactionDate
                _Category = CaseFileType
                _Status = CaseFileStatus
                _Users = Users
                _SearchTerm = SearchTerm
            End Sub

        End Class

#End Region

    End Class

End Namespace
