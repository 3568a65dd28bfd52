' Wraps the estimates attached to a job as CSLA child objects. JobEstimateList loads the posted
' estimates for one job from the JobEstimate table, and each row becomes a JobEstimate through
' GetObject and Child_Fetch. Only the status can be changed after loading. Saving, whether as
' insert or update, only sends that status back through a stored procedure, along with the current
' user's name.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace JobCosting

    <Serializable()>
    Public Class JobEstimate
        Inherits CalvefenGeneralBusinessBase(Of JobEstimate)

#Region "Properties"

        ''' <summary>
        ''' Id is overridden from the general business base and filled only from the JobEstimateId
        ''' column.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the JobEstimateNumber column, not from a column named TransactionNumber.
        ''' </summary>
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' The one writable property; DoInsertUpdate persists only its change.
        ''' </summary>
        Protected Shared ReadOnly _JobEstimateStatusProperty As PropertyInfo(Of JobEstimateStatus) = RegisterProperty(Of JobEstimateStatus)(Function(c) c.JobEstimateStatus)
        Public Property JobEstimateStatus As JobEstimateStatus
            Get
                Return GetProperty(_JobEstimateStatusProperty)
            End Get
            Set(ByVal value As JobEstimateStatus)
                SetProperty(_JobEstimateStatusProperty, value)
            End Set
        End Property
#End Region

#Region "Code"

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region "Fetch"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads the current reader row as a child object; the caller owns the reader and advances
        ''' it.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As JobEstimate
            Return DataPortal.FetchChild(Of JobEstimate)(dr)
        End Function

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("JobEstimateId"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_TransactionNumberProperty, .GetString("JobEstimateNumber"))
                ' The status is stored as an integer id and loaded into the enum-typed property.
                LoadProperty(_JobEstimateStatusProperty, .GetInteger("JobEstimateStatusId"))
            End With
        End Sub

        ''' <summary>
        ''' Insert and update run the same status update, so this child never creates an estimate
        ''' row of its own.
        ''' </summary>
        Private Sub Child_Insert(parent As Job)
            DoInsertUpdate()
        End Sub

        Private Sub Child_Update(parent As Job)
            DoInsertUpdate()
        End Sub

        Private Sub DoInsertUpdate()
            ' Opens a platform connection through the company connection manager; both Using
            ' blocks release the command and connection even if execution throws.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[updateJobEstimateStatus]"

                    With cmd
                        .Parameters.AddWithValue("@JobEstimateId", Id)
                        ' The enum is sent as its integer value to match the JobEstimateStatusId
                        ' column.
                        .Parameters.AddWithValue("@JobEstimateStatusId", CInt(JobEstimateStatus))
                        .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

    End Class
    <Serializable()>
    Public Class JobEstimateList
        Inherits CalvefenBusinessListBase(Of JobEstimateList, JobEstimate)

#Region "Shared Factory Methods"
        ''' <summary>
        ''' Loaded as a child collection, so it is expected to be fetched and saved through a parent
        ''' object rather than on its own.
        ''' </summary>
        Public Shared Function GetList(ByVal JobId As Integer) As JobEstimateList
            Return DataPortal.FetchChild(Of JobEstimateList)(JobId)
        End Function

        Private Sub New()
        End Sub
#End Region

#Region "Data Access"
        Private Sub Child_Fetch(ByVal JobId As Integer)
            ' List-changed events are suppressed while rows are added, so bound listeners are not
            ' notified once per row. They are turned back on after loading.
            RaiseListChangedEvents = False
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.Text
                        ' The format only fills in table and column names. The job id still
                        ' travels as the @JobId parameter, and only rows with IsPosted = 1 are
                        ' returned.
                        .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = {2} AND {3} = 1", "[jc].[JobEstimate]", "JobId", "@JobId", "IsPosted")
                        .Parameters.AddWithValue("@JobId", JobId)

                        Using dr As New ExtendedSafeDataReader(.ExecuteReader)
                            While dr.Read
                                ' Each row becomes one JobEstimate, added in reader order; an
                                ' empty result leaves the list empty.
                                Add(JobEstimate.GetObject(dr))
                            End While
                        End Using
                    End With
                End Using
            End Using
            RaiseListChangedEvents = True
        End Sub
#End Region
    End Class

End Namespace
