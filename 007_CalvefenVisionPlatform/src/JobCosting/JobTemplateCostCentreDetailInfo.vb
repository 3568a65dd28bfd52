' Provides a read-only view of the cost centres attached to one job template, joining each link
' row to its cost centre record to get code, description and status.
' JobTemplateCostCentreDetailInfoList.GetList runs the list's Child_Fetch through the child data
' portal. That method runs one query filtered by template id and turns each row into a
' JobTemplateCostCentreDetailInfo through GetObject, which reads the reader's current row. The
' info type exposes getters only, and its values are set only during that fetch.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting

    <Serializable()>
    Public NotInheritable Class JobTemplateCostCentreDetailInfo
        Inherits CalvefenReadOnlyBase(Of JobTemplateCostCentreDetailInfo)

#Region "Properties"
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

        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _BlockedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Blocked)
        Public ReadOnly Property Blocked() As Boolean
            Get
                Return GetProperty(_BlockedProperty)
            End Get
        End Property

#End Region

#Region "Factory Methods"
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads only the current row; the list's loop advances the reader.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As JobTemplateCostCentreDetailInfo
            Return DataPortal.FetchChild(Of JobTemplateCostCentreDetailInfo)(dr)
        End Function

#End Region

#Region "Data Access"

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            With edr
                ' Id is taken from the CostCentreId column, so it identifies the cost centre
                ' rather than the template link row; two templates that both use cost centre 5
                ' each yield an item with Id 5.
                LoadProperty(_IdProperty, .GetInteger("CostCentreId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_BlockedProperty, .GetBoolean("Blocked"))

            End With
        End Sub

#End Region

    End Class

    <Serializable()>
    Public NotInheritable Class JobTemplateCostCentreDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of JobTemplateCostCentreDetailInfoList, JobTemplateCostCentreDetailInfo)

#Region "Factory Methods"

        Friend Shared Function GetList(JobTemplateId As Integer) As JobTemplateCostCentreDetailInfoList
            Return DataPortal.FetchChild(Of JobTemplateCostCentreDetailInfoList)(JobTemplateId)
        End Function
        Public Sub New()

        End Sub

#End Region

#Region "Data Access"

        Private Sub Child_Fetch(JobTemplateId As Integer)

            ' The read-only flag is lifted so Add works during the load, and list-change events
            ' are muted so no notification fires for each row. Both settings are restored once the
            ' reader is done.
            IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using Cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = Cm.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.Text
                        ' Table and column names come from fixed literals passed to String.Format,
                        ' and only the template id is a SQL parameter. The inner join drops any
                        ' link row with no matching cost centre.
                        .CommandText = String.Format("SELECT * FROM {0} JC INNER JOIN {1} C ON JC.{2} = C.{3} WHERE JC.{4} = @JobTemplateId",
                                                     "[jc].[JobTemplateCostCentre]",
                                                     "[jc].[CostCentre]",
                                                     "CostCentreId",
                                                     "CostCentreId",
                                                     "JobTemplateId")
                        .Parameters.AddWithValue("@JobTemplateId", JobTemplateId)

                        Using dr = New ExtendedSafeDataReader(.ExecuteReader)
                            ' Each row becomes one item; a query that returns no rows leaves the
                            ' list empty.
                            While dr.Read
                                Me.Add(JobTemplateCostCentreDetailInfo.GetObject(dr))
                            End While
                        End Using
                    End With
                End Using
            End Using

            IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
