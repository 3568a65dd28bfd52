' Gives a read-only snapshot of one user row from the admin user table, looked up by id through
' the data portal. GetObject wraps the id in a SingleCriteria, and DataPortal_Fetch runs a
' parameterised query and loads the first matching row. IsValid records whether a row was found.
' When no row matches, the fetch still returns an object, with IsValid and Active False, Id 0 and
' UserName at its registered default.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin

<Serializable()> _
Public Class UserDetailInfo
    Inherits CalvefenReadOnlyBase(Of UserDetailInfo)
#Region " Business Methods "

#Region " Properties "

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return Me.GetProperty(_IdProperty)
        End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public ReadOnly Property UserName() As String
        Get
            Return Me.GetProperty(_UserNameProperty)
        End Get
    End Property
    Private Shared ReadOnly _UserNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UserName)

    Public ReadOnly Property Active() As Boolean
        Get
            Return Me.GetProperty(_ActiveProperty)
        End Get
    End Property
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    ''' <summary>
    ''' Reports whether the fetch found a row, not the result of any validation rules.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return Me.GetProperty(_IsValidProperty)
        End Get
    End Property
    Private Shared ReadOnly _IsValidProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsValid)

#End Region

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Friend, so only code in this assembly can load users by id.
    ''' </summary>
    Friend Shared Function GetObject(ByVal UserId As Integer) As UserDetailInfo
        Return DataPortal.Fetch(Of UserDetailInfo)(New SingleCriteria(Of UserDetailInfo, Integer)(UserId))
    End Function

    Private Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region " Data Access "

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of UserDetailInfo, Integer))

        Using context = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = context.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' Only the table and column names come from Constants, and the id is bound as a
                ' parameter, giving "SELECT * FROM [admin].[User] WHERE UserId = @UserId".
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @UserId", Constants.FullTableName, Constants.Columns.UserId)
                cmd.Parameters.AddWithValue("@UserId", criteria.Value)

                Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' Only the first result row is read, and any further matching rows are
                    ' ignored.
                    If edr.Read Then
                        ' Set only on this branch, so a missing user leaves IsValid at False.
                        LoadProperty(_IsValidProperty, True)
                        With edr
                            LoadProperty(_IdProperty, .GetInteger(Constants.Columns.UserId))
                            LoadProperty(_UserNameProperty, .GetString(Constants.Columns.UserName))
                            ' The IsActive column feeds the Active property, so the property name
                            ' and the column name differ.
                            LoadProperty(_ActiveProperty, .GetBoolean(Constants.Columns.IsActive))
                        End With
                    End If
                End Using
            End Using
        End Using

    End Sub

#End Region


    Friend NotInheritable Class Constants
        Public Const Schema As String = "admin"
        Public Const Table As String = "User"
        ''' <summary>
        ''' The brackets quote the name User, which is a reserved word in SQL Server, so the
        ''' generated query parses.
        ''' </summary>
        Public Const FullTableName = "[" & Schema & "].[" & Table & "]"
        Public NotInheritable Class Columns
            Public Const UserId As String = "UserId"
            Public Const UserName As String = "UserName"
            Public Const IsActive As String = "IsActive"
        End Class
    End Class

End Class

End Namespace
