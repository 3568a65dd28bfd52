' Holds the per-user approval limit rows of an approval group: ApprovalGroupLimit is an editable
' child of ApprovalGroupLimitList, and ApprovalGroupLimitDetailInfo is a read-only copy of the
' same data with its group id and sort order. The validation rules keep the Required flags ordered
' by limit, so that required rows form the lower part of the list. Rules on Required and Limit
' change sibling rows through the shared parent list, with list-changed events held back
' meanwhile. Rows are built from a data reader's current row or created with a default limit, and
' they are deleted through a stored procedure.
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Csla.Validation

Namespace Creditors

    <Serializable()> _
Public Class ApprovalGroupLimit
        Inherits Core.CalvefenGeneralBusinessBase(Of ApprovalGroupLimit)

#Region "Business Methods"

#Region " Properties "

        Friend Shared _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _LimitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Limit)
        ''' <summary>
        ''' New rows start at 1,000,000, which is inside this range.
        ''' </summary>
        <Range(0, 100000000)>
        Public Property Limit() As Decimal
            Get
                Return GetProperty(_LimitProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_LimitProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UserProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.User)

        <Required()> _
        Public Property User() As Integer
            Get
                Return GetProperty(_UserProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_UserProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _RequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Required)

        <Required()> _
        Public Property Required() As Boolean
            Get
                Return GetProperty(_RequiredProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_RequiredProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gives the zero-based position in the parent list, used to break ties between equal
        ''' limits. A row with no list parent reports 0 and so ties with the first row.
        ''' </summary>
        Friend ReadOnly Property LineNo As Integer
            Get
                If TypeOf Me.Parent Is ApprovalGroupLimitList Then
                    Return TryCast(Me.Parent, ApprovalGroupLimitList).IndexOf(Me)
                End If

                Return 0
            End Get
        End Property

#End Region

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Both User rules run when User changes. The Required and Limit rules change other
            ' rows rather than report errors, so they always return True.
            ValidationRules.AddRule(Of ApprovalGroupLimit)(AddressOf CheckForDuplicateUsers, _UserProperty)
            ValidationRules.AddRule(Of ApprovalGroupLimit)(AddressOf ActiveUserRequired, _UserProperty)
            ValidationRules.AddRule(Of ApprovalGroupLimit)(AddressOf SetRequiredOption, _RequiredProperty)
            ValidationRules.AddRule(Of ApprovalGroupLimit)(AddressOf SetRequiredOptionOnLimitChange, _LimitProperty)

        End Sub

        Private Shared Function ActiveUserRequired(target As ApprovalGroupLimit, e As RuleArgs) As Boolean

            ' Loads the user object on every check of this rule.
            Dim targetUser = Admin.User.GetObject(target.User)

            ' Yields True only when the user is inactive and the list's root parent is active.
            ' With no parent list, the null-propagation gives Nothing, which the If below treats
            ' as false.
            Dim mustBeActive As Boolean? = Not (targetUser.IsActive) AndAlso TryCast(target.Parent, ApprovalGroupLimitList)?.RootParent?.Active

            If mustBeActive Then

                e.Description = "User must be active"
                Return False

            End If

            Return True

        End Function

        Private Shared Function SetRequiredOptionOnLimitChange(target As ApprovalGroupLimit, e As RuleArgs) As Boolean
            ' Cascades only when the rule state is PropertyHasChanged, so other checks of the rule
            ' leave siblings alone.
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

            Dim list = TryCast(target.Parent, ApprovalGroupLimitList)
            If list IsNot Nothing Then

                If (From obj In list Where obj.Required = True).Any() Then
                    Dim raiseEvents = list.RaiseListChangedEvents
                    ' Events stay off during the bulk change and are restored in Finally, even if
                    ' an assignment throws.
                    list.RaiseListChangedEvents = False
                    Try
                        ' For example, with limits 500 (required), 300 and 1000 (both not
                        ' required), maxLimit is 500, so the 300 row becomes required and the 1000
                        ' row does not.
                        Dim maxLimit = Enumerable.Max(list.Where(Function(obj) obj.Required), Function(obj2) obj2.Limit)

                        Dim linesToChange = list.Where(Function(obj) obj.Limit <= maxLimit And obj.Required = False).ToList
                        ' Each assignment goes through the Required setter of that sibling row.
                        linesToChange.ForEach(Sub(o) o.Required = True)
                    Finally
                        list.RaiseListChangedEvents = raiseEvents
                    End Try
                End If
            End If


            Return True
        End Function

        Private Shared Function SetRequiredOption(target As ApprovalGroupLimit, e As RuleArgs) As Boolean

            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

            Dim list = TryCast(target.Parent, ApprovalGroupLimitList)
            If list IsNot Nothing Then

                Dim raiseEvents = list.RaiseListChangedEvents
                list.RaiseListChangedEvents = False
                Try
                    If target.Required Then

                        Dim linesToChange = list.Where(Function(obj) obj.Limit < target.Limit OrElse obj.Limit = target.Limit AndAlso obj.LineNo < target.LineNo).ToList
                        linesToChange.ForEach(Sub(o) o.Required = True)

                    Else
                        ' This mirrors the branch above: clearing a row clears every higher limit
                        ' and each equal limit placed later. The strict comparisons leave the
                        ' target itself out of both sets.
                        Dim linesToChange = list.Where(Function(obj) obj.Limit > target.Limit OrElse obj.Limit = target.Limit AndAlso obj.LineNo > target.LineNo).ToList
                        linesToChange.ForEach(Sub(o) o.Required = False)

                    End If

                Finally
                    list.RaiseListChangedEvents = raiseEvents
                End Try
            End If

            Return True

        End Function

        Private Shared Function CheckForDuplicateUsers(target As ApprovalGroupLimit, e As RuleArgs) As Boolean

            ' Rows with the same Id are skipped, so a row never matches itself. With no parent
            ' list, the result is Nothing.
            Dim duplicateUser = TryCast(target.Parent, ApprovalGroupLimitList)?.Any(Function(p) p.User.Equals(target.User) AndAlso Not p.Id.Equals(target.Id))

            ' The message is raised only when the nullable result is True.
            If duplicateUser AndAlso duplicateUser.HasValue AndAlso duplicateUser Then

                e.Description = "Duplicate users are not allowed"
                Return False

            End If

            Return True

        End Function

#End Region

#Region " Constructors "

        Private Sub New()

            MyBase.DisableIEditableObject = True
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As ApprovalGroupLimit

            ' Child_Fetch reads the reader's current row and does not advance it, so the caller
            ' moves the reader between rows.
            Return DataPortal.FetchChild(Of ApprovalGroupLimit)(edr)

        End Function

        Friend Shared Function GetObject() As ApprovalGroupLimit

            Return DataPortal.CreateChild(Of ApprovalGroupLimit)()

        End Function

        Protected Overrides Sub Child_Create()

            ' The Id from GetNextId lets CheckForDuplicateUsers tell a new row apart from its
            ' siblings before it is saved.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_LimitProperty, 1000000D)

            MyBase.Child_Create()

        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("ApprovalGroupLimitId"))

                LoadProperty(_RequiredProperty, .GetBoolean("IsRequired"))
                LoadProperty(_LimitProperty, .GetDecimal("Limit"))
                LoadProperty(_UserProperty, .GetInteger("UserId"))

            End With

        End Sub

#End Region

#Region " Data Access Methods "

        ''' <summary>
        ''' Insert and update share DoInsertUpdate, and both receive the parent's id.
        ''' </summary>
        Private Sub Child_Insert(ByVal parentId As Integer)

            DoInsertUpdate(parentId)

        End Sub

        Private Sub Child_Update(ByVal parentId As Integer)

            DoInsertUpdate(parentId)

        End Sub

        Private Sub Child_DeleteSelf(ParentId As Integer)

            ' Deletes by the row's own id through the [cr].[deleteApprovalGroupLimit] procedure on
            ' a platform connection.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deleteApprovalGroupLimit]"

                    ' ReadProperty reads the value without the property authorization checks that
                    ' GetProperty applies.
                    cmd.Parameters.AddWithValue("@ApprovalGroupLimitId", ReadProperty(_IdProperty))
                    cmd.ExecuteNonQuery()

                End Using

            End Using

        End Sub

        Private Sub DoInsertUpdate(ParentId As Integer)


        End Sub

#End Region

    End Class

    ''' <summary>
    ''' A read-only copy of a limit row that also carries ApprovalGroupId and Level, filled in one
    ''' pass from the reader.
    ''' </summary>
    <Serializable()> _
    Public Class ApprovalGroupLimitDetailInfo
        Inherits Core.CalvefenReadOnlyBase(Of ApprovalGroupLimitDetailInfo)

#Region "Properties"

        Private _Id As Integer = 0
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _ApprovalGroupId As Integer = 0
        Public ReadOnly Property ApprovalGroupId() As Integer
            Get
                Return _ApprovalGroupId
            End Get
        End Property

        Private _Limit As Decimal = 0
        Public ReadOnly Property Limit() As Decimal
            Get
                Return _Limit
            End Get
        End Property

        Private _User As Integer = 0
        Public ReadOnly Property User() As Integer
            Get
                Return _User
            End Get
        End Property

        Private _Required As Boolean = False
        Public ReadOnly Property Required() As Boolean
            Get
                Return _Required
            End Get
        End Property

        Private _Level As Integer
        Public ReadOnly Property Level() As Integer
            Get
                Return _Level
            End Get
        End Property


#End Region

#Region "Constructors"

        Private Sub New()

        End Sub

#End Region

#Region "Factory Methods"

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ApprovalGroupLimitDetailInfo

            Return DataPortal.FetchChild(Of ApprovalGroupLimitDetailInfo)(edr)

        End Function

        ''' <summary>
        ''' Reads the same columns as the editable row, plus ApprovalGroupId and SortOrder, which
        ''' becomes Level.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("ApprovalGroupLimitId")
                _ApprovalGroupId = .GetInteger("ApprovalGroupId")
                _Limit = .GetDecimal("Limit")
                _User = .GetInteger("UserId")
                _Required = .GetBoolean("IsRequired")
                _Level = .GetInteger("SortOrder")
            End With
        End Sub

#End Region

    End Class

End Namespace
