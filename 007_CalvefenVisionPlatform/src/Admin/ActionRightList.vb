' Loads the action rights that belong to one role into a child list, filling it once from a stored
' procedure keyed by the role id. Role calls GetList both when it is created and when it is
' fetched, so the list is always part of a role's object graph. Once loaded, items can be edited
' but not removed.
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin

    <Serializable()> _
    Public Class ActionRightList

        Inherits CalvefenBusinessListBase(Of ActionRightList, ActionRight)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

        Friend Shared Function GetList(ByVal RoleId As Integer) As ActionRightList

            ' FetchChild calls Child_Fetch below with the role id wrapped as criteria, so the list
            ' loads as a child of the calling role.
            Return DataPortal.FetchChild(Of ActionRightList)(New SingleCriteria(Of ActionRightList, Integer)(RoleId))

        End Function

#End Region

#Region " Constructor "

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Every removal throws, so no right can be dropped from the list once it is loaded.
        ''' </summary>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)

            Throw New InvalidProgramException("This list does not support removal of items")

        End Sub

        Private Sub Child_Fetch(ByVal criteria As SingleCriteria(Of ActionRightList, Integer))

            ' Notifications are off during the bulk load so that each Add does not raise
            ' ListChanged; they are switched back on after the connection is released.
            Me.RaiseListChangedEvents = False

            Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    With cmd

                        .CommandType = System.Data.CommandType.StoredProcedure
                        .CommandText = "[admin].[getActionRights]"

                        .Parameters.AddWithValue("@RoleId", criteria.Value)

                        Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(.ExecuteReader)

                            While dr.Read
                                ' One ActionRight per row, kept in the order the procedure returns
                                ' the rows.
                                Me.Add(ActionRight.GetObject(dr))
                            End While

                        End Using

                    End With

                End Using

            End Using

            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#Region " Event Handlers "

#End Region

    End Class

End Namespace
