' Holds the editable child collection of SupplierDeliveryMethod items for one Supplier, which is
' the list's parent. GetList creates an empty list for ids below 1, and otherwise loads every
' stored row for that supplier. On save, the supplier's Id is passed to the base update, which
' hands it to each child's insert or update.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Csla

Namespace Creditors
<Serializable()> _
Public Class SupplierDeliveryMethodList
    Inherits CalvefenBusinessListBase(Of SupplierDeliveryMethodList, SupplierDeliveryMethod)

#Region " Business Methods "

    ''' <summary>
    ''' TryCast gives Nothing when the parent is not a Supplier. CheckDuplicates reads Id from this
    ''' value.
    ''' </summary>
    Friend ReadOnly Property RootParent() As Supplier
        Get
            Return TryCast(Parent, Supplier)
        End Get
    End Property

    Protected Overrides Function AddNewCore() As Object
        Dim item = DataPortal.CreateChild(Of SupplierDeliveryMethod)()

        ' The item is added before rules are checked so its Parent is set. The sibling-based rules
        ' then see the list, and RenumberPriority turns the starting 0 into max + 1.
        Add(item)

        item.CheckRules()

        Return item
    End Function

#End Region

#Region " Factory Methods "
    Private Sub New()
        ' Require use of factory methods
    End Sub
    Friend Shared Function GetList(parentId As Integer) As SupplierDeliveryMethodList
        ' Example: an unsaved supplier with id 0 gets a new, empty list, and the database is not
        ' queried.
        If parentId < 1 Then
            Return DataPortal.CreateChild(Of SupplierDeliveryMethodList)()
        End If
        Return DataPortal.FetchChild(Of SupplierDeliveryMethodList)(parentId)
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Create()
        MyBase.Child_Create()
    End Sub

    Private Sub Child_Fetch(ParentId As Integer)

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmg = ctx.Connection.CreateCommand()
                cmg.CommandType = CommandType.Text
                ' The table and column names are fixed literals, and the supplier id is a
                ' parameter.
                cmg.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SupplierID", _
                                               "[cr].[SupplierDeliveryMethod]", _
                                               "SupplierId")
                cmg.Parameters.AddWithValue("@SupplierId", ParentId)


                Using edr As New ExtendedSafeDataReader(cmg.ExecuteReader)
                    Do While edr.Read
                        Add(SupplierDeliveryMethod.GetObject(edr))
                    Loop
                End Using
            End Using
        End Using
    End Sub

    Protected Overrides Sub Child_Update(ByVal ParamArray parameters() As Object)
        ' The first parameter must be the owning Supplier, because its Id is what each child
        ' receives as parentId.
        MyBase.Child_Update(CType(parameters(0), Supplier).Id)
    End Sub

#End Region

End Class

End Namespace
