' Holds one role's allow flag within a period's role list and is saved under its parent period. A
' rule on Role rejects a role number that another entry in the same list already uses. New entries
' are created either empty or as copies of another entry, each with a fresh Id. Inserts and
' updates share one merge procedure that returns the stored Id.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Services
Imports Calvefen.Vision.Platform.Core.Utilities
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Extensions

Namespace GeneralLedger
<Serializable()>
Public Class PeriodRole
    Inherits CalvefenGeneralBusinessBase(Of PeriodRole)


#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _RoleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Role)
    Public Property Role() As Integer
        Get
            Return GetProperty(_RoleProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_RoleProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AllowedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Allowed)
    Public Property Allowed() As Boolean
        Get
            Return GetProperty(_AllowedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_AllowedProperty, value)
        End Set
    End Property


    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ValidationRules.AddRule(AddressOf NoDuplicateRoles, _RoleProperty)
    End Sub

    ''' <summary>
    ''' Compares the entry against every sibling, skipping itself by Id, so two entries sharing a
    ''' Role both fail. Without a parent there is nothing to compare against, and the rule passes.
    ''' </summary>
    Private Shared Function NoDuplicateRoles(target As PeriodRole, e As RuleArgs) As Boolean
        If (target.Parent IsNot Nothing) Then
            For Each item In DirectCast(target.Parent, PeriodRoleList)
                If (target.Role = item.Role AndAlso target.Id <> item.Id) Then
                    e.Description = "Duplicate roles are not allowed"
                    Return False
                End If
            Next
        End If
        Return True
    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' require use of factory methods
        DisableIEditableObject = True
    End Sub

    Friend Shared Function NewObject() As PeriodRole
        Return DataPortal.CreateChild(Of PeriodRole)()
    End Function

    Friend Shared Function NewObject(source As PeriodRole) As PeriodRole
        Return DataPortal.CreateChild(Of PeriodRole)(source)
    End Function

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As PeriodRole
        Return DataPortal.FetchChild(Of PeriodRole)(dr)
    End Function

#End Region

#Region "Child Data Access"

    Protected Overrides Sub Child_Create()
        LoadProperty(_IdProperty, GetNextId)
        MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Copies Role and Allowed but takes a new Id, so the copy is saved as its own row and does not
    ''' overwrite the source's row.
    ''' </summary>
    Protected Overloads Sub Child_Create(source As PeriodRole)
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_RoleProperty, source.Role)
        LoadProperty(_AllowedProperty, source.Allowed)
        MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Maps the columns PeriodRoleId, RoleId and IsAllowed from the current row.
    ''' </summary>
    Public Overloads Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
        With dr
            LoadProperty(_IdProperty, .GetInteger("PeriodRoleId"))
            LoadProperty(_RoleProperty, .GetInteger("RoleId"))
            LoadProperty(_AllowedProperty, .GetBoolean("IsAllowed"))
        End With
    End Sub

    Protected Overloads Sub Child_Update(parent As Period)
        DoInsertUpdate(parent)
    End Sub

    Protected Overloads Sub Child_Insert(parent As Period)
        DoInsertUpdate(parent)
    End Sub

    ''' <summary>
    ''' Deletes the stored row by this entry's Id.
    ''' </summary>
    Protected Overrides Sub Child_DeleteSelf()
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[gl].[deletePeriodRole]"
                    .Parameters.AddWithValue("@PeriodRoleId", ReadProperty(_IdProperty))
                    .ExecuteNonQuery()
                End With
            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate(parent As Period)

        Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using Cmd As SqlClient.SqlCommand = Ctx.Connection.CreateCommand
                With Cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[gl].[mergePeriodRole]"
                    ' @PeriodRoleId goes both in and out, so a new entry's generated Id is
                    ' replaced by the key the merge procedure returns.
                    .Parameters.AddWithValue("@PeriodRoleId", ReadProperty(_IdProperty)).Direction = ParameterDirection.InputOutput
                    .Parameters.AddWithValue("@PeriodId", parent.Id)
                    .Parameters.AddWithValue("@RoleId", ReadProperty(_RoleProperty))
                    .Parameters.AddWithValue("@IsAllowed", ReadProperty(_AllowedProperty))
                    .ExecuteNonQuery()

                    LoadProperty(_IdProperty, DirectCast(.Parameters("@PeriodRoleId").Value, Integer))
                End With
            End Using

        End Using

    End Sub

#End Region

End Class
End Namespace
