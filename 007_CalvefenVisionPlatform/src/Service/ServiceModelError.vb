' Represents one error code of a service model as an editable CSLA child object, holding code,
' description, active flag, issue and resolution text. Instances come only from the data portal:
' Child_Create assigns defaults, Child_Fetch reads one row from a reader owned by the parent list,
' and saving goes through Child_Insert, Child_Update or Child_DeleteSelf, each given the owning
' ServiceModel. Insert and update share one merge stored procedure that writes the record Id back.
' A validation rule checks the code against its siblings in the parent ServiceModelErrorList, so
' it only has effect once the item sits in that list.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace Service

<Serializable>
Public NotInheritable Class ServiceModelError
    Inherits CalvefenGeneralBusinessBase(Of ServiceModelError)
    Implements ICloneAsNew

#Region "Business Properties and Methods"

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    ''' <summary>
    ''' Code is mandatory and at most 25 characters; uniqueness within the list is added separately
    ''' in AddBusinessRules.
    ''' </summary>
    <Required(), StringLength(25)>
    Public Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    <Required(), StringLength(50)>
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_ActiveProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _IssueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Issue)
    Public Property Issue() As String
        Get
            Return GetProperty(_IssueProperty)
        End Get
        Set(value As String)
            SetProperty(_IssueProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ResolutionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Resolution)
    Public Property Resolution() As String
        Get
            Return GetProperty(_ResolutionProperty)
        End Get
        Set(value As String)
            SetProperty(_ResolutionProperty, value)
        End Set
    End Property

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Registers the sibling-uniqueness check on Code with priority 5, so it runs when Code
        ' changes.
        ValidationRules.AddRule(Of ServiceModelError)(AddressOf CheckUniqueError, _CodeProperty, 5)
    End Sub

    Private Shared Function CheckUniqueError(target As ServiceModelError, e As Csla.Validation.RuleArgs) As Boolean

        ' An item not yet in a list has no siblings to clash with, so it passes.
        If target.Parent Is Nothing Then Return True

        For Each error1 As ServiceModelError In DirectCast(target.Parent, ServiceModelErrorList)
            ' The Id test skips the item itself; for example, items with Id 3 and Id 4 that both
            ' have Code "E1" each fail, while a lone "E1" passes.
            If target.Code = error1.Code AndAlso target.Id <> error1.Id Then
                e.Description = "A record with this value already exists"
                Return False
            End If
        Next
        Return True

    End Function

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Private so instances come only from the data portal; IEditableObject support for data
    ''' binding is switched off for this child.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
        Me.DisableIEditableObject = True
    End Sub

    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceModelError
        Return DataPortal.FetchChild(Of ServiceModelError)(edr)
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Called when this new object is created as a new record (default data)
    ''' </summary>
    Protected Overrides Sub Child_Create()
        ' New records get their Id from GetNextId and start active before the base defaults run.
        MyBase.LoadProperty(_IdProperty, GetNextId())
        MyBase.LoadProperty(_ActiveProperty, True)
        MyBase.Child_Create()

    End Sub

    Protected Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        ' Column names must match what the parent's reader returns, and the reader is already
        ' positioned on this item's row.
        MyBase.LoadProperty(_IdProperty, edr.GetInteger("ServiceModelErrorId"))
        MyBase.LoadProperty(_CodeProperty, edr.GetString("Code"))
        MyBase.LoadProperty(_DescriptionProperty, edr.GetString("Description"))
        MyBase.LoadProperty(_ActiveProperty, edr.GetBoolean("IsActive"))
        MyBase.LoadProperty(_IssueProperty, edr.GetString("Issue"))
        MyBase.LoadProperty(_ResolutionProperty, edr.GetString("Resolution"))
    End Sub

    ''' <summary>
    ''' Insert and update run the same procedure; the owning ServiceModel supplies the foreign key.
    ''' </summary>
    Protected Overloads Sub Child_Insert(ByVal parent As ServiceModel)
        DoInsertUpdate(parent)
    End Sub

    Protected Overloads Sub Child_Update(ByVal parent As ServiceModel)
        DoInsertUpdate(parent)
    End Sub

    Protected Overloads Sub Child_DeleteSelf(ByVal parent As ServiceModel)
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[deleteServiceModelError]"
                cmd.Parameters.AddWithValue("@ServiceModelErrorId", Id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate(parent As ServiceModel)
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[mergeServiceModelError]"
                ' Id is sent as InputOutput so the procedure can return the stored record's key,
                ' which is loaded back after execution in place of the value that was sent.
                cmd.Parameters.AddWithValue("@ServiceModelErrorId", Id).Direction = ParameterDirection.InputOutput
                cmd.Parameters.AddWithValue("@ServiceModelId", parent.Id)
                cmd.Parameters.AddWithValue("@Code", Code)
                cmd.Parameters.AddWithValue("@Description", Description)
                cmd.Parameters.AddWithValue("@IsActive", Active)
                cmd.Parameters.AddWithValue("@Issue", Issue)
                cmd.Parameters.AddWithValue("@Resolution", Resolution)

                cmd.ExecuteNonQuery()

                LoadProperty(_IdProperty, CInt(cmd.Parameters("@ServiceModelErrorId").Value))
            End Using
        End Using
    End Sub

#End Region

#Region "ICloneAsNew"

    Private Sub ICloneAsNew_CloneAsNew() Implements ICloneAsNew.CloneAsNew
        ' MarkNew makes the next save an insert; a fresh Id and Active = True are set through
        ' SetProperty, so the copy is dirty and its rules run again.
        MarkNew()
        SetProperty(_IdProperty, GetNextId)
        SetProperty(_ActiveProperty, True)
    End Sub

#End Region

End Class

End Namespace
