' Loads read-only financial details for one service item as a child object. GetObject passes the
' id through the data portal to Child_Fetch, which runs a stored procedure and stores the id only
' when a row comes back. CanAccess checks the current principal against this class's full type
' name.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Service.Enquiry

  <Serializable()> _
  Public NotInheritable Class FinancialInfo
    Inherits CalvefenReadOnlyBase(Of FinancialInfo)

#Region " Business Properties "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

#End Region

#Region " Constructors "

    Private Sub New()
      ' force use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function GetObject(ByVal ServiceItemId As Integer) As FinancialInfo
      Return CSLA.DataPortal.FetchChild(Of FinancialInfo)(ServiceItemId)
    End Function

    Public Shared Function CanAccess() As Boolean
      Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(FinancialInfo).FullName)
    End Function

#End Region

#Region " Data Access "


    Private Shadows Sub Child_Fetch(ByVal serviceItemId As Integer)
      Using cn = ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = cn.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[getServiceRequestFinancial]"

          ' The service item id is sent as the procedure's service request id.
          cmd.Parameters.AddWithValue("@ServiceRequestId", serviceItemId)

          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            ' If no row is returned, Id keeps its default value, and no other columns are read
            ' even when a row exists.
            If edr.Read() Then
              ' Assign any values we need
              LoadProperty(_IdProperty, serviceItemId)
            End If
          End Using

        End Using
      End Using


    End Sub

#End Region


  End Class

End Namespace
