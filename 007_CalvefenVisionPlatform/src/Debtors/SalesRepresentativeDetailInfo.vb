' Loads a read-only check on one sales representative: its id and whether it is active. The
' representative can be found by numeric id, or by code, which is first turned into an id with a
' scalar query and then fetched the same way. IsValid records whether the fetch found a row. An
' unknown id or code therefore still returns an object, with IsValid False, Active False and Id 0,
' instead of raising an error.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors
  <Serializable()>
  Public NotInheritable Class SalesRepresentativeDetailInfo
    Inherits CalvefenReadOnlyBase(Of SalesRepresentativeDetailInfo)

#Region " Business Methods "

#Region " Properties & Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property


    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public ReadOnly Property Active() As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
    End Property

    ''' <summary>
    ''' A plain field, not a registered property; it stays False unless DataPortal_Fetch reads a
    ''' row.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid As Boolean
      Get
        Return _isValid
      End Get
    End Property

#End Region

#End Region

#Region " Constructors "

    Private Sub New()
      ' prevent direct creation
    End Sub

#End Region

#Region " Factory Methods "
    Public Overloads Shared Function GetObject(ByVal Id As Integer) As SalesRepresentativeDetailInfo
      ' The id travels in a SingleCriteria to DataPortal_Fetch.
      Return DataPortal.Fetch(Of SalesRepresentativeDetailInfo)(New SingleCriteria(Of SalesRepresentativeDetailInfo, Integer)(Id))
    End Function

    Public Overloads Shared Function GetObject(ByVal code As String) As SalesRepresentativeDetailInfo
      ' The code is passed as the @Code parameter. The query returns Integer? so that a code with
      ' no match can come back empty instead of throwing.
      Dim srId = Core.Data.ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                                                      WHERE {2} = @Code",
                                                                                       "SalesRepresentativeId",
                                                                                       "[dr].[SalesRepresentative]",
                                                                                       "Code"),
                                                                      "@Code", code)

      ' A code with no match becomes id 0, which is passed on to the id fetch.
      Return GetObject(srId.GetValueOrDefault(0))
    End Function

#End Region

#Region " Data Access - Root "

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesRepresentativeDetailInfo, Integer))
      Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = Ctx.Connection.CreateCommand()
          cmd.CommandType = CommandType.Text
          ' Every column is selected, but only SalesRepresentativeId and IsActive are read.
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SalesRepresentativeId",
                                          "[dr].[SalesRepresentative]",
                                          "SalesRepresentativeId")
          cmd.Parameters.AddWithValue("@SalesRepresentativeId", criteria.Value)
          Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            With sdr
              ' Only the first row is used. If there is no row, IsValid and both properties keep
              ' their defaults.
              If .Read Then
                _isValid = True
                LoadProperty(_IdProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
              End If
            End With
          End Using
        End Using
      End Using
    End Sub

#End Region

  End Class
End Namespace
