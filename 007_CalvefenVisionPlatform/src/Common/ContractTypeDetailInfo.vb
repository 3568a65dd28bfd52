' Read-only view of a single contract type that reports a missing row through IsValid instead of
' throwing, unlike the editable ContractType. GetObject by id fetches through the data portal with
' a SingleCriteria. GetObject by code first turns the code into an id with a scalar query and then
' takes the same path. DataPortal_Fetch sets _isValid only when a row is read. Callers should
' therefore check IsValid before relying on the other properties, which otherwise stay at their
' defaults.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

  <Serializable()> _
  Public NotInheritable Class ContractTypeDetailInfo
    Inherits CalvefenReadOnlyBase(Of ContractTypeDetailInfo)

    ''' <summary>
    ''' Define Business object properties
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    ''' <summary>
    ''' Starts False and is set only in DataPortal_Fetch, once a row has been read.
    ''' </summary>
    Private _isValid As Boolean = False

    ''' <summary>
    ''' Initialize Object properties
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Public ReadOnly Property Code As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
    End Property

    Public ReadOnly Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

    Public ReadOnly Property Active As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
    End Property

    Public ReadOnly Property IsValid As Boolean
      Get
        Return _isValid
      End Get
    End Property

    ''' <summary>
    ''' Business object constructor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()
      'allows object creation
    End Sub

    ''' <summary>
    ''' Get an existing object
    ''' </summary>
    ''' <param name="Id">Criteria</param>
    ''' <returns>Business object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetObject(ByVal Id As Integer) As ContractTypeDetailInfo
      Return DataPortal.Fetch(Of ContractTypeDetailInfo)(New SingleCriteria(Of ContractTypeDetailInfo, Integer)(Id))
    End Function

    ''' <summary>
    ''' Get an existing object
    ''' </summary>
    ''' <param name="code">Criteria</param>
    ''' <returns>Business object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetObject(ByVal code As String) As ContractTypeDetailInfo
      ' For an unknown code the scalar returns Nothing, and GetValueOrDefault(0) turns it into id
      ' 0. The fetch then looks for ContractTypeId 0 and, unless such a row exists, returns an
      ' object whose IsValid is False.
      Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                                                                              "ContractTypeId",
                                                                              "[cm].[ContractType]",
                                                                              "Code"), "@Code", code).GetValueOrDefault(0))
    End Function

    ''' <summary>
    ''' Fetch an existing object from DB
    ''' </summary>
    ''' <param name="criteria"></param>
    ''' <remarks></remarks>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ContractTypeDetailInfo, Integer))
      Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.Text

          cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", "[cm].[ContractType]", "ContractTypeId")

          cmd.Parameters.AddWithValue("@Id", criteria.Value)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            ' When no row is found, Id, Code, Description and Active keep their default values and
            ' IsValid stays False; no error is raised.
            If dr.Read Then
              _isValid = True
              ' The IsActive column maps to Active and ContractTypeId maps to Id, the same mapping
              ' the editable ContractType uses.
              LoadProperty(_IdProperty, dr.GetInteger("ContractTypeId"))
              LoadProperty(_CodeProperty, dr.GetString("Code"))
              LoadProperty(_DescriptionProperty, dr.GetString("Description"))
              LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
            End If
          End Using
        End Using
      End Using
    End Sub

  End Class

End Namespace
