' Loads a role's title and description by id from the platform database into a read-only object
' through the data portal. GetObject wraps the id in a single-value criteria. DataPortal_Fetch
' runs a parameterised query and sets IsValid only when a row is found.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Text

Namespace Admin

''' <summary>
''' Serializable so the data portal can move the object between where it is fetched and where it is
''' used.
''' </summary>
<Serializable()> _
  Public Class RoleDetailInfo
    Inherits CalvefenReadOnlyBase(Of RoleDetailInfo)

#Region "Business Properties"

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)

    Public ReadOnly Property Code() As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
    End Property
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

    Public ReadOnly Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    Public ReadOnly Property Active() As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
    End Property
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    Public ReadOnly Property IsValid() As Boolean
      Get
        Return GetProperty(_IsValidProperty)
      End Get
    End Property
    Private Shared ReadOnly _IsValidProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsValid)

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' The argument is matched against the RoleId column. An id with no row still returns an
    ''' object, with IsValid False.
    ''' </summary>
    Friend Shared Function GetObject(ByVal UserId As Integer) As RoleDetailInfo
      Return DataPortal.Fetch(Of RoleDetailInfo)(New SingleCriteria(Of RoleDetailInfo, Integer)(UserId))
    End Function

    ''' <summary>
    ''' Private, so instances come only from GetObject through the data portal.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region

#Region "Data Access"

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of RoleDetailInfo, Integer))
      Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' The column and table names are fixed constants formatted into the text; only the id is
          ' passed as a parameter.
          cmd.CommandText = _
            String.Format("SELECT {0},{1} FROM {2} WHERE {3} = @RoleId", _
                          "Title", _
                          "Description", _
                          "[admin].[Role]", _
                          "RoleId")

          cmd.Parameters.AddWithValue("@RoleId", criteria.Value)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
            ' Only the first row is read. With no row, IsValid stays False and Id, Code and
            ' Description keep their defaults of 0 and Nothing.
            If dr.Read() Then
              LoadProperty(_IsValidProperty, True)
              With dr
                LoadProperty(_IdProperty, criteria.Value)
                ' Code is filled from the Title column.
                LoadProperty(_CodeProperty, .GetString("Title"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
              End With
            End If
          End Using

        End Using
      End Using
    End Sub

#End Region

  End Class

End Namespace
