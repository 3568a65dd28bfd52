' Loads a read-only list of the cost centres linked to one job, meant to sit as a child inside a
' larger object. GetList passes the job id to the CSLA data portal, which runs the list's
' Child_Fetch. That method joins the cost centre table to the job link table and walks the result
' rows. For each row, GetObject sends the same reader through the portal to the item's
' Child_Fetch, which copies five columns into read-only properties.
Imports System.Linq.Expressions
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting
#Region " Info Class "

    <Serializable()>
    Public NotInheritable Class JobCostCentreDetailInfo
        Inherits CalvefenReadOnlyBase(Of JobCostCentreDetailInfo)

#Region " Properties "


        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Registering through a lambda lets CSLA tie this field to the Id property, so that
        ''' GetProperty and LoadProperty can use it; the fields below follow the same pattern.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Code)

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Description)

        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.Active)


        Public ReadOnly Property Blocked() As Boolean
            Get
                Return GetProperty(_BlockedProperty)
            End Get
        End Property
        Private Shared ReadOnly _BlockedProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.Blocked)
#End Region

#Region " Constructor "

        ''' <summary>
        ''' Private, so items are built only by GetObject through the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As JobCostCentreDetailInfo
            ' The reader must already be on a row; the item reads that row but never advances it.
            Return DataPortal.FetchChild(Of JobCostCentreDetailInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The column names here must match what the list's query returns. Both joined tables have
        ''' a CostCentreId column, but the join makes the two values equal, so either one gives the
        ''' same id.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("CostCentreId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_BlockedProperty, .GetBoolean("Blocked"))
            End With
        End Sub

#End Region


    End Class

#End Region

#Region " Info List Class "

    <Serializable()>
    Public NotInheritable Class JobCostCentreDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of JobCostCentreDetailInfoList, JobCostCentreDetailInfo)

#Region " Constructors "

        Public Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetList(ByVal JobId As Integer) As JobCostCentreDetailInfoList
            Return DataPortal.FetchChild(Of JobCostCentreDetailInfoList)(JobId)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal JobId As Integer)
            ' A read-only list rejects Add, so it is unlocked first; muting change events avoids
            ' firing one ListChanged per row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            'Get all the JobCostCentres for the current Job
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.Text

                        ' The placeholders expand to C.CostCentreId = JC.CostCentreId AND JC.JobId
                        ' = @JobId, with C as the cost centre table and JC as the link table.
                        ' Because it is an inner join, a job with no linked cost centres gives an
                        ' empty list.
                        .CommandText = String.Format("SELECT * FROM {0} C INNER JOIN {1} JC ON C.{3} = JC.{2} AND JC.{4} = @JobId",
                                         "[jc].[CostCentre]",
                                         "[jc].[JobCostCentre]",
                                         "CostCentreId",
                                         "CostCentreId",
                                         "JobId")
                        ' The job id is sent as a parameter rather than being formatted into the
                        ' SQL text.
                        .Parameters.AddWithValue("@JobId", JobId)

                        Using edr As New ExtendedSafeDataReader(.ExecuteReader)
                            While edr.Read()
                                Me.Add(JobCostCentreDetailInfo.GetObject(edr))
                            End While
                        End Using
                    End With
                End Using
            End Using

            ' The list is locked again so callers cannot change it, and change events are turned
            ' back on.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region


End Namespace
