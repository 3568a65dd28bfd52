Imports System.Data.SqlClient
Imports Csla
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core


Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports System.Linq

Namespace Debtors
''' <summary>
''' Editable list of a customer's delivery methods, owned by a Customer. Priority and duplicate
''' rules look across all items in this list.
''' </summary>
<Serializable()> Public Class CustomerDeliveryMethodList
  Inherits CalvefenBusinessListBase(Of CustomerDeliveryMethodList, CustomerDeliveryMethod)


#Region "Properties"

  ''' <summary>
  ''' Provide access to the root parent to simplify processes
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend ReadOnly Property RootParent As Customer
    Get
      ' Nothing when the parent is not a Customer.
      Return TryCast(Parent, Customer)
    End Get
  End Property

#End Region

#Region "Overrides"
  ''' <summary>
  ''' Provide an override to new addition to set parent properties
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Protected Overrides Function AddNewCore() As Object

    ' The item is added before its rules are checked. The rules need Parent to find duplicates and
    ' to place a priority of 0 after the others.
    Dim itm As CustomerDeliveryMethod = DataPortal.CreateChild(Of CustomerDeliveryMethod)()
    Add(itm)
    itm.CheckRules()

    Return itm

  End Function

#End Region

#Region " Factory Methods "

  Private Sub New()
    ' Require use of factory methods
  End Sub

  ''' <summary>
  ''' Create Method. Will accept a value of zero if a customer does not exist
  ''' </summary>
  ''' <param name="parentId"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend Shared Function GetList(ByVal parentId As Integer) As CustomerDeliveryMethodList
    ' An Id below 1 means the customer has not been saved yet. An empty list is created without
    ' querying the database.
    If parentId < 1 Then
      Return DataPortal.CreateChild(Of CustomerDeliveryMethodList)()
    End If

    Return DataPortal.FetchChild(Of CustomerDeliveryMethodList)(parentId)
  End Function

#End Region

#Region "Data Access"

  ''' <summary>
  ''' Can only be told to create by parent
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub Child_Create()
    MyBase.Child_Create()
  End Sub

  ''' <summary>
  ''' Fetch a list based on the owning customer
  ''' </summary>
  ''' <param name="ParentId"></param>
  ''' <remarks></remarks>
  Private Sub Child_Fetch(ByVal ParentId As Integer)
    '  Declare an SQL context object that will get the transaction coordinator from the factory.
    '  When called from the server this will pick up the ambient context; when called
    '  from the client a client-side proxy object to the transaction coordinator will
    '  be returned.
    '  

    Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

      '  Use a data access command object to encapsulate the data access action
      '  and its mapping of parameters.
      '  

      Using command = ctx.Connection.CreateCommand()
        '  Now we define a query such as appropriate to the data store.
        '  For an SQL database, this could be a stored procedure name
        '  or an SQL command to be executed.

        command.CommandType = CommandType.Text
        ' There is no ORDER BY, so items keep the order the database returns and are not sorted by
        ' priority.
        command.CommandText = _
      String.Format("SELECT * FROM {0} WHERE {1} = @CustomerID", "[dr].[CustomerDeliveryMethod]", "CustomerId")


        '  Associate parameters from our business object with query parameters.

        command.Parameters.AddWithValue("@CustomerId", ParentId)

        '  Now use the command object to fetch the data returned by the query
        '  and load in into the business object.

        '  Create a safe data reader
        Using safeDR = New ExtendedSafeDataReader(command.ExecuteReader)
          '  Create the business objects from the safe data reader
          With safeDR
            While .Read()
              Add(CustomerDeliveryMethod.GetObject(safeDR))
            End While
          End With
        End Using

      End Using

    End Using

  End Sub

  Protected Overrides Sub Child_Update(ByVal ParamArray parameters() As Object)
    ' parameters(0) must be the owning Customer. Its Id is passed to each child's insert, update
    ' and delete as parentId.
    MyBase.Child_Update(CType(parameters(0), Customer).Id)
  End Sub

#End Region


End Class
End Namespace
