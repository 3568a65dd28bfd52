' Loads the read-only list of archived documents for one transaction type and a set of transaction
' ids. Both GetList overloads pass a type and an id list to FetchChild, which runs Child_Fetch.
' Child_Fetch calls the getDocumentArchive stored procedure and adds one DocumentArchiveInfo per
' returned row.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions

Namespace DocumentArchive.Enquiry
  <Serializable()> _
  Public Class DocumentArchiveInfoList
    Inherits CalvefenReadOnlyListBase(Of DocumentArchiveInfoList, DocumentArchiveInfo)

#Region " Constructors "

    Private Sub New()
      ' prevent direct creation
    End Sub

#End Region

#Region " Factory Methods "

    Public Shared Function GetList(ByVal transactionType As Calvefen.Vision.Platform.Core.Enumerations.TransactionType, ByVal transactionId As Integer) As DocumentArchiveInfoList
      ' Wraps the single id in a one-element list so that both overloads share the same fetch
      ' path.
      Dim ids As New List(Of Integer)
      ids.Add(transactionId)
      Return Csla.DataPortal.FetchChild(Of DocumentArchiveInfoList)(transactionType, ids)
    End Function

    Public Shared Function GetList(ByVal transactionType As Calvefen.Vision.Platform.Core.Enumerations.TransactionType, ByVal transactionIds As List(Of Integer)) As DocumentArchiveInfoList
      Return Csla.DataPortal.FetchChild(Of DocumentArchiveInfoList)(transactionType, transactionIds)
    End Function

    Private Sub Child_Fetch(ByVal transactionType As Calvefen.Vision.Platform.Core.Enumerations.TransactionType, ByVal transactionIds As List(Of Integer))
      ' The list is unlocked so that Add is allowed, and change events are silenced while rows are
      ' loaded.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

        Using cmd = cm.Connection.CreateCommand

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[trn].[getDocumentArchive]"
          ' The enum is sent as its underlying integer value.
          cmd.Parameters.AddWithValue("@TransactionTypeId", Convert.ToInt32(transactionType))
          ' The whole id list goes through one parameter, so a single call covers every id.
          cmd.Parameters.AddTableParameter("@TransactionId", transactionIds)
          Using dr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            Do While dr.Read
              Me.Add(DocumentArchiveInfo.GetObject(dr))
            Loop
          End Using

        End Using
      End Using

      ' Relocks the list and turns events back on, so callers receive it unmodifiable.
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
