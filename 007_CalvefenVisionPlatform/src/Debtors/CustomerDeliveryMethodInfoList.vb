Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors
''' <summary>
''' Read-only list of a customer's delivery methods. Each row is joined with the method's code,
''' description and cut-off time.
''' </summary>
<Serializable()> Public NotInheritable Class CustomerDeliveryMethodInfoList
  Inherits CalvefenReadOnlyListBase(Of CustomerDeliveryMethodInfoList, CustomerDeliveryMethodInfo)

#Region " Factory Methods "

  Public Sub New()
  End Sub

  Friend Shared Function GetList(ByVal CustomerId As Integer) As CustomerDeliveryMethodInfoList
    Return DataPortal.FetchChild(Of CustomerDeliveryMethodInfoList)(CustomerId)
  End Function

#End Region

#Region "Data Access"
  ''' <summary>
  ''' Child Fetch the delivery methods of the customer
  ''' </summary>
  ''' <param name="CustomerId"></param>
  ''' <remarks></remarks>
  Private Sub Child_Fetch(ByVal CustomerId As Integer)
    ' The list is unlocked and change events are turned off only while rows are added. Both are
    ' restored after loading.
    IsReadOnly = False
    RaiseListChangedEvents = False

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
        ' Because this is an inner join, rows whose delivery method has no match in
        ' cm.DeliveryMethod are left out. There is no ORDER BY, so rows are not sorted by
        ' priority.
        command.CommandText = _
            String.Format("Select SDM.*, " & vbNewLine & _
                          "                                     DM.{0}, DM.{1}, DM.{2}" & vbNewLine & _
                          "                                FROM {3} SDM" & vbNewLine & _
                          "                          INNER JOIN {4} DM ON " & vbNewLine & _
                          "                                     DM.{5} = SDM.{6}" & vbNewLine & _
                          "                               WHERE SDM.{7} = @CustomerId", "Code", "Description", "CutOffTime", _
                                        "[dr].[CustomerDeliveryMethod]", "[cm].[DeliveryMethod]", "DeliveryMethodId", "DeliveryMethodId", "CustomerId")

        '  Associate parameters from our business object with query parameters.

        command.Parameters.AddWithValue("@CustomerId", CustomerId)

        '  Now use the command object to fetch the data returned by the query
        '  and load in into the business object.

        '  Create a safe data reader
        Using safeDR = New ExtendedSafeDataReader(command.ExecuteReader)
          '  Create the business objects from the safe data reader
          With safeDR
            While .Read()
              ' Each row becomes one read-only item, in the order the reader returns them.
              Add(CustomerDeliveryMethodInfo.GetObject(safeDR))
            End While
          End With
        End Using

      End Using

    End Using

    IsReadOnly = True
    RaiseListChangedEvents = True

  End Sub

#End Region
End Class
End Namespace
