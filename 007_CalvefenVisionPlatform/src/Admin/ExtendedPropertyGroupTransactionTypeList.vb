' Editable child list of the transaction-type links for one template group item. GetList sends
' both the group id and the item id through the child data portal to Child_Fetch. Child_Fetch
' picks one of two stored procedures by the item id and adds one item per returned row.
' MarkAllDirty lets the owner force a full save, and HasDeletedItems shows whether removals are
' pending.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Models

Namespace Admin
<Serializable()> _
Public Class ExtendedPropertyGroupTransactionTypeList
    Inherits CalvefenBusinessListBase(Of ExtendedPropertyGroupTransactionTypeList, ExtendedPropertyGroupTransactionType)

#Region " Business Methods & Shared Methods "
    Public Sub New()
    End Sub

    Public ReadOnly Property HasDeletedItems() As Boolean
        Get
            ' DeletedList holds items removed from the list until the next save deletes them. A
            ' null or empty DeletedList means no deletions are pending.
            Return (Me.DeletedList IsNot Nothing AndAlso Me.DeletedList.Count > 0)
        End Get
    End Property
#End Region

#Region " Exists "

#End Region

#Region " Criteria "

#End Region

#Region " Constructors "

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Marks every current item dirty so the next save updates each of them, not only the changed
    ''' ones. Items already in DeletedList are not touched.
    ''' </summary>
    Friend Shadows Sub MarkAllDirty()
        For Each item As ExtendedPropertyGroupTransactionType In Me
            item.MarkDirty()
        Next
    End Sub

    Friend Shared Function GetList(ByVal ExtendedPropertyTemplateGroupId As Integer, ByVal ExtendedPropertyTemplateGroupItemId As Integer) As ExtendedPropertyGroupTransactionTypeList
        Return DataPortal.FetchChild(Of ExtendedPropertyGroupTransactionTypeList)(New TransactionTypeCriteria(ExtendedPropertyTemplateGroupId, ExtendedPropertyTemplateGroupItemId))
    End Function
#End Region

#Region " Serialisation "

#End Region

#Region " Data Access "
    ''' <summary>
    ''' Carries both ids because Child_Fetch needs the group id when the item id is below 1 and the
    ''' item id otherwise.
    ''' </summary>
    <System.Serializable()> _
    Private Class TransactionTypeCriteria
        Private _ExtendedPropertyTemplateGroupId As Integer
        Public ReadOnly Property ExtendedPropertyTemplateGroupId() As Integer
            Get
                Return _ExtendedPropertyTemplateGroupId
            End Get
        End Property

        Private _ExtendedPropertyTemplateGroupItemId As Integer
        Public ReadOnly Property ExtendedPropertyTemplateGroupItemId() As Integer
            Get
                Return _ExtendedPropertyTemplateGroupItemId
            End Get
        End Property

        Public Sub New(ByVal ExtendedPropertyTemplateGroupId As Integer, ByVal ExtendedPropertyTemplateGroupItemId As Integer)
            _ExtendedPropertyTemplateGroupId = ExtendedPropertyTemplateGroupId
            _ExtendedPropertyTemplateGroupItemId = ExtendedPropertyTemplateGroupItemId
        End Sub
    End Class

    Private Overloads Sub Child_Fetch(criteria As TransactionTypeCriteria)
        ' Events are muted while rows are added and restored at the end, so bound controls see one
        ' load rather than one change per row.
        RaiseListChangedEvents = False
        Using MyCnManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm As SqlClient.SqlCommand = MyCnManager.Connection.CreateCommand
                cm.CommandType = CommandType.StoredProcedure
                ' Example: an item id of 0 runs GetNewTemplateGroupItems with the group id. An
                ' item id of 7 runs GetTemplateGroupItemsTypes with 7, and the group id is then
                ' not sent.
                If criteria.ExtendedPropertyTemplateGroupItemId < 1 Then
                    cm.CommandText = "admin.GetNewTemplateGroupItems"
                    cm.Parameters.AddWithValue("@ExtendedPropertyTemplateGroupId", criteria.ExtendedPropertyTemplateGroupId)
                Else
                    cm.CommandText = "admin.GetTemplateGroupItemsTypes"
                    cm.Parameters.AddWithValue("@ExtendedPropertyTemplateGroupItemId", criteria.ExtendedPropertyTemplateGroupItemId)
                End If

                cm.CommandTimeout = Database.DefaultExtendedCommandTimeOut

                Using edr As New ExtendedSafeDataReader(cm.ExecuteReader)
                    While edr.Read
                        Add(ExtendedPropertyGroupTransactionType.GetObject(edr))
                    End While
                End Using
            End Using

        End Using
        RaiseListChangedEvents = True
    End Sub

#End Region

End Class
End Namespace
