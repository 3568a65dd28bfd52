' Holds the items of one extended-property template and loads them for a template id from a
' table-valued function, building one item from each row. List change events are turned off during
' loading. Items added later are re-validated so the unique-name rule sees their siblings.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin

    <Serializable()> _
    Public Class ExtendedPropertyTemplateItemList
        Inherits CalvefenBusinessListBase(Of ExtendedPropertyTemplateItemList, ExtendedPropertyTemplateItem)

#Region " Properties "

        Public ReadOnly Property HasDeletedItems As Boolean
            Get
                ' True only when the deleted list exists and holds at least one removed item
                ' waiting to be deleted.
                Return Not DeletedList Is Nothing AndAlso DeletedList.Count > 0
            End Get
        End Property

#End Region

#Region " Business Methods "

        Protected Overrides Sub OnListChanged(ByVal e As ListChangedEventArgs)
            If RaiseListChangedEvents Then MyBase.OnListChanged(e)

            ' An item added at index 1 or higher has its rules run again now that its Parent is
            ' this list, so a duplicate name is caught.
            If e.ListChangedType = ListChangedType.ItemAdded AndAlso e.NewIndex >= 1 Then
                Me.Item(e.NewIndex).CheckRules()
            End If
        End Sub

#End Region

#Region " Factory Methods "

        Public Sub New()

        End Sub

        Friend Shared Function GetList(ByVal ExtendPropertyTemplateId As Integer) As ExtendedPropertyTemplateItemList
            Return DataPortal.FetchChild(Of ExtendedPropertyTemplateItemList)(New SingleCriteria(Of ExtendedPropertyTemplateItemList, Integer)(ExtendPropertyTemplateId))
        End Function

        Private Sub Child_Fetch(ByVal criteria As SingleCriteria(Of ExtendedPropertyTemplateItemList, Integer))
            ' With events off, OnListChanged does not run for fetched rows, so loading raises no
            ' per-item notifications and runs no rule rechecks.
            Me.RaiseListChangedEvents = False

            Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0}(@ExtendPropertyTemplateId)", "[admin].[ExtendedPropertyTemplateItems]")
                    cmd.Parameters.AddWithValue("@ExtendPropertyTemplateId", criteria.Value)
                    Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read()
                            Me.Add(ExtendedPropertyTemplateItem.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
