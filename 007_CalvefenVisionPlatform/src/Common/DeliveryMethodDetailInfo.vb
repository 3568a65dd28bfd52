Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

  ''' <summary>
  ''' Read-only snapshot of one delivery method ([cm].[DeliveryMethod]). A lookup that finds no row
  ''' still returns an object, with IsValid False.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class DeliveryMethodDetailInfo
    Inherits CalvefenReadOnlyBase(Of DeliveryMethodDetailInfo)

    Private _Id As Integer
    Private _CustomerActive As Boolean
    Private _SupplierActive As Boolean
    Private _isValid As Boolean = False

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property CustomerActive() As Boolean
      Get
        Return _CustomerActive
      End Get
    End Property

    Public ReadOnly Property SupplierActive() As Boolean
      Get
        Return _SupplierActive
      End Get
    End Property

    Public ReadOnly Property IsValid As Boolean
      Get
        Return _isValid
      End Get
    End Property

    Private Sub New()
    End Sub

    Friend Shared Function GetObject(id As Integer) As DeliveryMethodDetailInfo
      Return DataPortal.FetchChild(Of DeliveryMethodDetailInfo)(id)
    End Function

    Private Sub Child_Fetch(id As Integer)
      Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Id", "[cm].[DeliveryMethod]", "DeliveryMethodId")
          cmd.Parameters.AddWithValue("@Id", id)
          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            If dr.Read Then
              _isValid = True
              _Id = dr.GetInteger("DeliveryMethodId")
              _CustomerActive = dr.GetBoolean("CustomerActive")
              _SupplierActive = dr.GetBoolean("SupplierActive")
            End If
          End Using
        End Using
      End Using
    End Sub

  End Class

End Namespace
