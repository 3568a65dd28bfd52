' Read-only view of a job template's stages joined with their stage master data.
' JobTemplateStageDetailInfoList.GetList runs one query for a template Id. It builds a
' JobTemplateStageDetailInfo from each returned row through the data portal's child fetch. The
' items expose only getters, so the list serves display and lookup rather than editing.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting

    <Serializable()> _
    Public NotInheritable Class JobTemplateStageDetailInfo

        Inherits Core.CalvefenReadOnlyBase(Of JobTemplateStageDetailInfo)

#Region " Properties "

        ''' <summary>
        ''' Holds the stage's Id taken from the StageId column, not the JobTemplateStage row key.
        ''' Two items for the same stage would therefore share an Id.
        ''' </summary>
        Private Shared ReadOnly _
        _IdProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Maintains metadata about Id.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _
        _CodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Maintains metadata about Code.
        ''' </summary>
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _
        _DescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Maintains metadata about Description.
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _
        _IsActiveProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        ''' <summary>
        ''' Maintains metadata about IsActive.
        ''' </summary>
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _
          _BlockedProperty As PropertyInfo(Of Boolean) = _
           RegisterProperty(Of Boolean)(Function(c) c.Blocked)

        Public ReadOnly Property Blocked() As Boolean
            Get
                Return GetProperty(_BlockedProperty)
            End Get
        End Property
#End Region

#Region " Factory Methods "

        Private Sub New()
            ' must use factory methods
        End Sub

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As JobTemplateStageDetailInfo

            Return DataPortal.FetchChild(Of JobTemplateStageDetailInfo)(dr)

        End Function

#End Region

#Region " Child Data Access "
        ''' <summary>
        ''' Reads columns by name from the current row of the joined result. The reader must already
        ''' be on a row.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("StageId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_BlockedProperty, .GetBoolean("Blocked"))
            End With
        End Sub

#End Region

    End Class

    <Serializable()> _
    Public NotInheritable Class JobTemplateStageDetailInfoList

        Inherits Core.CalvefenReadOnlyListBase(Of JobTemplateStageDetailInfoList, JobTemplateStageDetailInfo)

#Region " Factory Methods "

        ''' <summary>
        ''' Fetches every stage linked to the given template. A template Id with no matching rows
        ''' gives an empty list.
        ''' </summary>
        Friend Shared Function GetList(ByVal JobTemplateId As Integer) _
        As JobTemplateStageDetailInfoList

            Return DataPortal.FetchChild(Of JobTemplateStageDetailInfoList)(JobTemplateId)

        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(JobTemplateId As Integer)

            ' The finished list is read-only, so it is unlocked for loading. List-change events
            ' are silenced so each added row does not raise its own notification, and both
            ' settings are restored after the reader is drained.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand

                    With cmd

                        .CommandType = System.Data.CommandType.Text

                        ' The table and column names are fixed literals formatted into the text,
                        ' while the template Id travels as a parameter. SELECT * over the join
                        ' returns StageId from both tables, and Child_Fetch reads columns by name.
                        .CommandText = String.Format("SELECT * FROM {0} JS INNER JOIN {1} S ON JS.{2} = S.{3} WHERE JS.{4} = @JobTemplateId",
                                                     "[jc].[JobTemplateStage]", "[jc].[Stage]", "StageId", "StageId", "JobTemplateId")

                        .Parameters.AddWithValue("@JobTemplateId", JobTemplateId)

                        Using edr As New ExtendedSafeDataReader(.ExecuteReader)
                            While edr.Read

                                ' Each row becomes one item through the item's child fetch.
                                Me.Add(JobTemplateStageDetailInfo.GetObject(edr))

                            End While

                        End Using

                    End With

                End Using

            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub
#End Region

    End Class

End Namespace
