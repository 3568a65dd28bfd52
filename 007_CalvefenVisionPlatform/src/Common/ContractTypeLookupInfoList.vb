' Read-only list of contract type lookup entries, loaded the same way as ContractTypeInfoList but
' filled with ContractTypeLookupInfo items. The parameterless fetch forwards a Nothing date, which
' returns every row. A date limits the query to rows whose LastModifiedOn is at or after it.
' Loading runs with the list unlocked and change notifications off, and both are restored once the
' reader is finished.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Csla.DataPortal
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace Common

  <Serializable()> _
  Public NotInheritable Class ContractTypeLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of ContractTypeLookupInfoList, ContractTypeLookupInfo)

    ''' <summary>
    ''' Business object constructor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()
      'allows object creation
    End Sub

    Private Sub DataPortal_Fetch()
      DataPortal_Fetch(New SingleCriteria(Of ContractTypeLookupInfoList, Date?)(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ContractTypeLookupInfoList, Date?))
      ' Add needs the list to be writable, and turning notifications off avoids one ListChanged
      ' event for each loaded entry.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlCommand = cm.Connection.CreateCommand()
          cmd.CommandType = CommandType.Text

          cmd.CommandText = String.Format("SELECT * 
                              FROM {0}",
                              "[cm].[ContractType]")

          If criteria.Value.HasValue Then
            cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate",
                                             "LastModifiedOn")
            ' The date is passed as a parameter; only the fixed column name is formatted into the
            ' SQL text.
            cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())

            While dr.Read()
              ' Each entry copies the reader's current row, and only this loop advances the
              ' reader.
              Add(ContractTypeLookupInfo.GetObject(dr))
            End While

          End Using
        End Using
      End Using

      ' The list is locked again, so callers cannot add or remove entries after loading.
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

  End Class

End Namespace
