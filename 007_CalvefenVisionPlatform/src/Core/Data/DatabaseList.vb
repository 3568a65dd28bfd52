Imports System.Data.SqlClient
Imports Csla.Data

Namespace Core.Data

  ''' <remarks>ListObject</remarks>
  Public Class DatabaseList
    Inherits List(Of Database)

#Region " Constants "

    Public Class CONSTANTS

      Class STORED_PROCS
        Public Const FETCH As String = "getCompanyList"
      End Class


      Class SP_PARAMS
        Public Const WINDOW_USER As String = "@WindowUser"
      End Class

    End Class

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Each call queries the common database afresh; nothing is cached. It throws the information
    ''' exception from GetCommonManager when the common connection is invalid.
    ''' </summary>
    Public Shared Function GetList() As DatabaseList
      Return New DatabaseList
    End Function

    Private Sub New()
      BuildList()
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Loads a collection of <see cref="Database"></see> items.
    ''' </summary>
    Private Sub BuildList()

      ' getCompanyList receives the process's Windows user name. Each returned row becomes one
      ' Database through its Friend constructor, kept in reader order.
      Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCommonManager()
        Using cmd As SqlCommand = mgr.Connection.CreateCommand
          cmd.CommandText = CONSTANTS.STORED_PROCS.FETCH
          cmd.CommandType = CommandType.StoredProcedure

          With cmd
            .Parameters.AddWithValue(CONSTANTS.SP_PARAMS.WINDOW_USER, Environment.UserName)
          End With
          Using dr As SqlDataReader = cmd.ExecuteReader
            While dr.Read
              Add(New Database(dr))
            End While
          End Using
        End Using
      End Using
    End Sub

#End Region

  End Class

End Namespace
