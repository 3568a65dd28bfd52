Imports Csla

Namespace Admin

  ''' <summary>
  ''' Keeps the editable list of group items for one extended property template group, loaded by
  ''' matching a group id in [admin].[ExtendedPropertyTemplateGroupItem]. GetList passes the id
  ''' through the data portal to Child_Fetch, which adds one item per row while change events are
  ''' switched off. OnListChanged forwards events only while they are enabled, and it reruns the
  ''' rules of each item reported as added.
  ''' </summary>
  <Serializable()> Public Class ExtendedPropertyTemplateGroupItemList
    Inherits Core.CalvefenBusinessListBase(Of ExtendedPropertyTemplateGroupItemList, ExtendedPropertyTemplateGroupItem)

    ''' <summary>
    ''' True once any item has been removed and is waiting in the deleted list; a deleted list that
    ''' does not exist counts as empty.
    ''' </summary>
    Public ReadOnly Property HasDeletedItems() As Boolean
      Get
        If Me.DeletedList IsNot Nothing Then
          Return Me.DeletedList.Count > 0
        End If
        Return False
      End Get
    End Property

    Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
      If Me.RaiseListChangedEvents Then
        MyBase.OnListChanged(e)
      End If
      ' Rules run for every added item, including the one at index 0.
      If e.ListChangedType = Global.System.ComponentModel.ListChangedType.ItemAdded Then
        ' The item is located through the index carried by the event.
        Item(e.NewIndex).CheckRules()
      End If
    End Sub

#Region "Factory Methods"

    Friend Shared Function GetList(ByVal ExtendPropertyTemplateId As Integer) As ExtendedPropertyTemplateGroupItemList
      Return DataPortal.FetchChild(Of ExtendedPropertyTemplateGroupItemList)(New SingleCriteria(Of ExtendedPropertyTemplateGroupItemList, Integer)(ExtendPropertyTemplateId))
    End Function

#End Region

#Region "Data Access"

    Private Sub Child_Fetch(ByVal criteria As SingleCriteria(Of ExtendedPropertyTemplateGroupItemList, Integer))

      ' Events are muted so that listeners are not notified once per loaded row; they are turned
      ' back on after the reader is done.
      Me.RaiseListChangedEvents = False
      Using cm = Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand

          'set the command
          cmd.CommandType = CommandType.Text
          ' The table and column names are literals formatted into the SQL, while the id itself is
          ' sent as a parameter.
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ExtendedPropertyTemplateGroupId", "[admin].[ExtendedPropertyTemplateGroupItem]", "ExtendedPropertyTemplateGroupId")

          'Add Parameters n VALUES 
          cmd.Parameters.AddWithValue("@ExtendedPropertyTemplateGroupId", criteria.Value)

          Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            While dr.Read
              Me.Add(ExtendedPropertyTemplateGroupItem.GetObject(dr))
            End While
          End Using
        End Using
      End Using

      Me.RaiseListChangedEvents = True

    End Sub

#End Region

  End Class

End Namespace
