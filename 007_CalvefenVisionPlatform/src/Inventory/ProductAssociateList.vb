' Holds the associate products of one base product. It loads them from [ic].[ProductAssociate] by
' ProductId and saves them through the base list update, using the owning Product's Id. RootParent
' exposes that Product to the item rules.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Linq
Imports Calvefen.Vision.Platform.Csla
Imports Csla
Imports Csla.Data

Namespace Inventory

	<Serializable()> _
	Public Class ProductAssociateList
		Inherits CalvefenBusinessListBase(Of ProductAssociateList, ProductAssociate)


		''' <summary>
		''' Nothing when the list is not owned by a Product; the item rules then skip every check
		''' that needs a base Id.
		''' </summary>
		Friend ReadOnly Property RootParent() As Product
			Get
				Return TryCast(Me.Parent, Product)
			End Get
		End Property

#Region "Data Access"

		''' <summary>
		''' The item is added before CheckRules so its rules see this list as Parent.
		''' RenumberPriority can then turn its priority 0 into the list maximum plus one.
		''' </summary>
		Protected Overrides Function AddNewCore() As Object
			Dim associate As ProductAssociate = DataPortal.CreateChild(Of ProductAssociate)()
			Me.Add(associate)
			associate.CheckRules()
			Return associate

		End Function

		Private Sub New()
			MyBase.New()
		End Sub

		Friend Shared Function GetList(ByVal parentId As Integer) As ProductAssociateList
			Dim plist As ProductAssociateList
			' An Id below 1 means the base product has no stored rows yet, so an empty list is
			' created without querying.
			If parentId < 1 Then
				plist = DataPortal.CreateChild(Of ProductAssociateList)()
			Else
				plist = DataPortal.FetchChild(Of ProductAssociateList)(New Object() {parentId})
			End If
			Return plist
		End Function

		Private Sub Child_Create()
			MyBase.Child_Create()
		End Sub

		Private Sub Child_Fetch(ByVal ParentId As Integer)

			Using _cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using command As SqlClient.SqlCommand = _cm.Connection.CreateCommand
					command.CommandType = CommandType.Text
					command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductID", "[ic].[ProductAssociate]", "ProductId")
					command.Parameters.AddWithValue("@ProductID", ParentId)
					Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(command.ExecuteReader())
						While edr.Read
							Me.Add(ProductAssociate.GetObject(edr))
						End While
					End Using
				End Using
			End Using
		End Sub

		Protected Overrides Sub Child_Update(ByVal ParamArray parameters() As Object)

			' parameters(0) must be the owning Product. Its Id becomes the Integer that each
			' child's Child_Insert and Child_Update take as parentId.
			MyBase.Child_Update(DirectCast(parameters(0), Product).Id)

		End Sub

#End Region

	End Class

End Namespace
