' Defines an editable child record linking a job template to a cost centre, holding the link's own
' Id, the cost centre id and a Blocked flag. Instances come only through the CSLA child data
' portal: NewObject runs Child_Create, and GetObject runs Child_Fetch on the reader's current row.
' Rules on CostCentreId check the cost centre through a lookup and, when the parent is a
' JobTemplateCostCentreList, look for duplicates among its siblings. Inserts and updates both go
' through one merge procedure, with the parent JobTemplate supplying the template id.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting

    <Serializable()> _
    Public NotInheritable Class JobTemplateCostCentre
        Inherits CalvefenGeneralBusinessBase(Of JobTemplateCostCentre)

#Region "Common"

#Region "Properties"

        ''' <summary>
        ''' Read-only to callers; the value is only written through LoadProperty: from GetNextId on
        ''' create, from the JobTemplateCostCentreId column on fetch, and from the merge procedure's
        ''' output parameter after a save.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the unique id for the Job Template Cost Centre.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCentreIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCentreId)
        ''' <summary>
        ''' Gets and sets the Cost Centre Id value.
        ''' </summary>
        Public Property CostCentreId() As Integer
            Get
                Return GetProperty(_CostCentreIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CostCentreIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BlockedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Blocked)
        ''' <summary>
        ''' Gets and sets the Blocked value.
        ''' </summary>
        Public Property Blocked() As Boolean
            Get
                Return GetProperty(_BlockedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_BlockedProperty, value)
            End Set
        End Property
#End Region


#Region "Overrides"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Both rules are attached to CostCentreId, so setting it re-runs the lookup check and
            ' the duplicate check together.
            ValidationRules.AddRule(AddressOf ValidCostCentre, _CostCentreIdProperty)
            ValidationRules.AddRule(AddressOf UniqueCostCentre, _CostCentreIdProperty)
        End Sub

        ''' <summary>
        ''' The checks run in order and the first failure wins: a lookup whose Id is 0 or below
        ''' reports the 'required' message even if it would also fail IsValid or Active. Only an
        ''' item that passes all three checks returns True.
        ''' </summary>
        Private Shared Function ValidCostCentre(target As JobTemplateCostCentre, e As Csla.Validation.RuleArgs) As Boolean

            Dim _info = CostCentreDetailInfo.GetObject(target.CostCentreId)
            If _info.Id <= 0 Then
                e.Description = "a cost centre is required"
                Return False
            ElseIf Not _info.IsValid Then
                e.Description = "Cost centre does not exist"
                Return False
            ElseIf Not _info.Active Then
                e.Description = "Cost centre must be active"
                Return False
            Else
                Return True
            End If


        End Function

        ''' <summary>
        ''' The duplicate test runs only when the parent is a JobTemplateCostCentreList; with any
        ''' other parent, or none, the rule passes.
        ''' </summary>
        Private Shared Function UniqueCostCentre(target As JobTemplateCostCentre, e As Csla.Validation.RuleArgs) As Boolean

            Dim p As JobTemplateCostCentreList = TryCast(target.Parent, JobTemplateCostCentreList)
            If p IsNot Nothing Then
                ' Siblings are matched on CostCentreId, and the item itself is left out by
                ' comparing Id. For example, two items with ids 1 and 2 that are both set to cost
                ' centre 7 each find the other, so both fail.
                If (From cc In p Where cc.CostCentreId = target.CostCentreId AndAlso cc.Id <> target.Id).FirstOrDefault IsNot Nothing Then
                    e.Description = "Duplicate cost centres are not allowed"
                    Return False
                End If
            End If

            Return True
        End Function

#End Region

#End Region

#Region "Constructors and Factory Methods"

        ''' <summary>
        ''' The private constructor forces creation through the factories. Disabling IEditableObject
        ''' turns off data-binding edit levels on this child.
        ''' </summary>
        Private Sub New()

            ' require use of factory method
            DisableIEditableObject = True
        End Sub

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As JobTemplateCostCentre
            Return DataPortal.FetchChild(Of JobTemplateCostCentre)(dr)
        End Function

        Friend Shared Function NewObject() As JobTemplateCostCentre
            Return DataPortal.CreateChild(Of JobTemplateCostCentre)()
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' The Id comes from GetNextId before the base create runs, because the duplicate rule
        ''' relies on Id to tell a new item apart from its siblings.
        ''' </summary>
        Protected Overrides Sub Child_Create()

            LoadProperty(_IdProperty, GetNextId())

            MyBase.Child_Create()

        End Sub

        ''' <summary>
        ''' Reads only the current row; the caller advances the reader, as
        ''' JobTemplateCostCentreList.Child_Fetch does.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("JobTemplateCostCentreId"))
                LoadProperty(_CostCentreIdProperty, .GetInteger("CostCentreId"))
                LoadProperty(_BlockedProperty, .GetBoolean("Blocked"))
            End With
        End Sub

        ''' <summary>
        ''' Insert and update both call DoInsertUpdate, so a single merge procedure serves both
        ''' paths.
        ''' </summary>
        Private Sub Child_Insert(parent As JobTemplate)

            DoInsertUpdate(parent)

        End Sub

        Private Sub Child_Update(parent As JobTemplate)

            DoInsertUpdate(parent)

        End Sub

        ''' <summary>
        ''' The delete is keyed only by this item's Id; the parent JobTemplate is not passed to the
        ''' procedure.
        ''' </summary>
        Private Sub Child_DeleteSelf(parent As JobTemplate)

            Using Cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = Cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[deleteJobTemplateCostCentre]"
                    With cmd
                        .Parameters.AddWithValue("@JobTemplateCostCentreId", Me.Id)
                        .ExecuteNonQuery()

                    End With
                End Using
            End Using

        End Sub

        Private Sub DoInsertUpdate(parent As JobTemplate)

            Using Cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = Cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergeJobTemplateCostCentre]"

                    ' Id travels in and back out through one InputOutput parameter, so the value
                    ' the procedure writes back can be read after execution.
                    Dim Param As New SqlClient.SqlParameter("@JobTemplateCostCentreId", SqlDbType.Int)
                    With Param
                        .Direction = ParameterDirection.InputOutput
                        .Value = Me.Id
                    End With

                    ' BypassPropertyChecks lets CostCentreId and Blocked be read without the
                    ' checks their getters normally apply.
                    Using BypassPropertyChecks
                        With cmd
                            .Parameters.Add(Param)
                            .Parameters.AddWithValue("@JobTemplateId", parent.Id)
                            .Parameters.AddWithValue("@CostCentreId", CostCentreId)
                            .Parameters.AddWithValue("@Blocked", Blocked)
                            ' After execution, the returned parameter value replaces Id, so later
                            ' saves and the duplicate rule use the stored key.
                            .ExecuteNonQuery()

                            ' get new Job Template Cost Centre primary key value.
                            LoadProperty(_IdProperty, Convert.ToInt32(Param.Value))

                        End With
                    End Using
                End Using
            End Using

        End Sub

#End Region

    End Class

End Namespace
