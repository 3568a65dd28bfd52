' Builds a child list of store exports from the StoreMap table, leaving out admin rows. GetList
' asks the data portal to create the child, which runs Child_Create; that reads each row whose
' IsAdmin is 0 and turns it into an item through StoreExport.GetObject, with list-change events
' held off until loading ends.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace RENBEVIK

''' <summary>
''' Contains a collection of segments and segment values on the system for use in segment mapping.
''' </summary>
<Serializable()> _
Public NotInheritable Class StoreExportList
  Inherits Core.CalvefenBusinessListBase(Of StoreExportList, StoreExport)

#Region " Parent "

  ''' <summary>
  ''' Reference to the root parent of this list
  ''' </summary>
  ''' <remarks></remarks>
  Public Shadows ReadOnly Property RootParent As ProfitAndLossExport
    Get
      ' Gives Nothing when the list has no parent or its parent is not a ProfitAndLossExport.
      Return TryCast(Me.Parent, ProfitAndLossExport)
    End Get
  End Property

#End Region

#Region " Shared "

  Private Sub New()
    'Force use of factory methods,
  End Sub


  Friend Shared Function GetList() As StoreExportList
    ' Loading happens in Child_Create rather than a fetch, so each call runs the query again.
    Return DataPortal.CreateChild(Of StoreExportList)()
  End Function
#End Region

#Region " Data Access "

  Protected Overrides Sub Child_Create()
    ' With events off, adding rows raises no change notice per item; they come back on before the
    ' base create runs.
    Me.RaiseListChangedEvents = False
    Using CommandMgr As ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
      Using Cmd As SqlCommand = CommandMgr.Connection.CreateCommand
        With Cmd
          .CommandType = CommandType.Text
          .CommandText = String.Format("SELECT *" & vbCrLf & _
                                       "                              FROM {0} " & vbCrLf & _
                                       "                              WHERE {1} = 0", _
                                       "[renbevik].[StoreMap]", "IsAdmin")

        End With

        Using EDR As New ExtendedSafeDataReader(Cmd.ExecuteReader)
          While EDR.Read
            Me.Add(StoreExport.GetObject(EDR))
          End While
        End Using
      End Using
    End Using
    Me.RaiseListChangedEvents = True
    MyBase.Child_Create()

  End Sub

#End Region

End Class

End Namespace
