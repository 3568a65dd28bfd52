' Loads the document output options of one customer or one supplier as a child list, with one item
' per row that a table-valued database function returns for that parent. Each Child_Fetch overload
' queries the function in its own schema. It passes each reader row to
' TransactionDocumentOption.GetObject with the same parent, so the item reads the matching id
' column.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports System.Data.SqlClient

Namespace Common
  
  <Serializable()> _
  Public Class TransactionDocumentOptionList
    Inherits CalvefenBusinessListBase(Of TransactionDocumentOptionList, TransactionDocumentOption)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

    Private Sub New()
    End Sub

    Public Shared Function GetList(ByVal parent As Debtors.Customer) As TransactionDocumentOptionList
      Return DataPortal.FetchChild(Of TransactionDocumentOptionList)(parent)
    End Function

    Public Shared Function GetList(ByVal parent As Creditors.Supplier) As TransactionDocumentOptionList
      Return DataPortal.FetchChild(Of TransactionDocumentOptionList)(parent)
    End Function

#End Region

#Region " Data Access "
    Private Sub Child_Fetch(ByVal parent As Debtors.Customer)
      ' List-changed events are switched off while rows are added, so binding consumers get no
      ' event for each Add. They are switched back on once loading ends.
      RaiseListChangedEvents = False
      Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' A row whose CustomerDocumentOptionId is NULL still becomes an item and takes its Id
          ' from GetNextId.
          cmd.CommandText = String.Format("SELECT * FROM {0}(@ParentId)", "[dr].[getCustomerDocumentOptionList]")
          cmd.Parameters.AddWithValue("@ParentId", parent.Id)

          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While edr.Read
              Me.Add(TransactionDocumentOption.GetObject(edr, parent))
            End While
          End Using
        End Using
      End Using

      RaiseListChangedEvents = True
    End Sub

    Private Sub Child_Fetch(ByVal parent As Creditors.Supplier)
      RaiseListChangedEvents = False
      Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' The supplier version has the same shape, but it reads the cr function so that items
          ' pick up SupplierDocumentOptionId.
          cmd.CommandText = String.Format("SELECT * FROM {0}(@ParentId)", "[cr].[getSupplierDocumentOptionList]")
          cmd.Parameters.AddWithValue("@ParentId", parent.Id)

          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While edr.Read
              Me.Add(TransactionDocumentOption.GetObject(edr, parent))
            End While
          End Using
        End Using
      End Using

      RaiseListChangedEvents = True
    End Sub
#End Region


  End Class

End Namespace
